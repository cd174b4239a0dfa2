' Carries a payments document received through the exchange contract and turns it into a
' WG_Payments business document. Import builds a store request for the mode, runs the attribute
' validations, creates the target document, and lets InitializeDocument copy the fields;
' StoreDocument then persists it. The base WGConstFeeHold supplies the shared fields, and its own
' InitializeDocument runs first, so this class only adds the payment-specific values.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange


Namespace Exchange

    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class WGPayments
        Inherits WGConstFeeHold

        ''' <summary>
        ''' Data members of a derived contract are serialized after all WGConstFeeHold members, so
        ''' these Order values only rank fields within this class.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=7)>
        <DateValidator()>
        Public Property CalcDate As Date

        <DataMember(IsRequired:=False, Order:=8)>
        <DateValidator()>
        Public Property TransDate As Date?

        <DataMember(IsRequired:=False, Order:=9)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property CorrSyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=10)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property PrePaySyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=30)>
        <StringValidator(1, trimMode:=TrimMode.All)>
        Public Property PaymentType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=40)>
        <StringValidator(3, trimMode:=TrimMode.All)>
        Public Property PrePaymentFeeHoldCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=50)>
        <NumberValidator(16, 2)>
        Public Property PrePaymentAmount As Decimal

        <DataMember(IsRequired:=False, Order:=60)>
        <NumberValidator(6, 2)>
        Public Property Percent As Decimal

        ''' <summary>
        ''' A data contract serializer skips constructors, so the String.Empty initializers do not
        ''' run when it creates the object. IsNullOrWhiteSpace therefore catches a missing element
        ''' (Nothing) as well as blanks, and both become payment type "1".
        ''' </summary>
        <OnDeserialized()>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            If String.IsNullOrWhiteSpace(Me.PaymentType) Then
                Me.PaymentType = "1"
            End If
        End Sub

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            Me.DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)

            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc = New WG_Payments(bos)
            InitializeDocument(bos, doc)

            StoreDocument(bos, doc, sr, False)
        End Sub

        ''' <summary>
        ''' Import always passes a WG_Payments instance, and the DirectCast throws
        ''' InvalidCastException for any other WG_ConstFeeHold subtype.
        ''' </summary>
        Protected Overrides Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_ConstFeeHold)
            MyBase.InitializeDocument(bos, doc)

            Dim d = DirectCast(doc, WG_Payments)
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
