' Takes one inventory item card as an exchange document and writes it into the accountant business
' layer. DataContractSerializer binds incoming XML onto the properties below. Import then
' validates those properties by their validator attributes and copies them onto a new
' BusinessObjects.InvNum through InitializeDocument. It stores that object and last imports any
' attachments against the stored object's DocISN. The class is also exposed to COM under a fixed
' identity.
Imports QuataVik.Core.Exchange
Imports QuataVik.Core
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange

    ''' <summary>
    ''' The Guid fixes the COM class identity, and AutoDual builds a dual interface from the public
    ''' members, so COM clients bind to that member layout; changing the Guid or renaming,
    ''' reordering or removing public members breaks those clients.
    ''' </summary>
    <ComVisible(True)>
    <Guid("E4DC7B74-F46F-4172-AE30-882DD19EE4D0")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class InvNum
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Empty-string defaults keep unset text members from being Nothing for instances built in
        ''' code; DataContractSerializer does not run constructors, so a deserialized document keeps
        ''' Nothing in any optional string absent from the XML.
        ''' </summary>
        Public Sub New()
            InvNumCode = String.Empty
            Name = String.Empty
            LongName = String.Empty
            Card = String.Empty
            Type = String.Empty
            DocNum = String.Empty
            PartnerCode = String.Empty
            PartnerAccount = String.Empty
            InvoiceNumber = String.Empty
            Department = String.Empty
            ResponsePersonCode = String.Empty
            FinIsDepreciate = False
            TaxIsDepreciate = False
            VATType = String.Empty
            BalSyntAccount = String.Empty
            DepSyntAccount = String.Empty
            ExpSyntAccount = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            SerialNum = String.Empty
            Passport = String.Empty
            Brand = String.Empty
            Description = String.Empty
            Maker = String.Empty
        End Sub

#Region "Overrides"

        ''' <summary>
        ''' Order fixes the element sequence the serializer writes and expects when reading; only
        ''' relative order counts, so gaps such as 4 to 7 are harmless, but an IsRequired member
        ''' missing from the input makes deserialization throw.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), StringValidator(12)>
        Public Property InvNumCode As String

        <DataMember(IsRequired:=True, Order:=1), StringValidator(255)>
        Public Property Name As String

        <DataMember(IsRequired:=False, Order:=2), StringValidator(255, False)>
        Public Property LongName As String

        <DataMember(IsRequired:=False, Order:=3), StringValidator(8, False)>
        Public Property Card As String

        <DataMember(IsRequired:=True, Order:=4), StringValidator(3)>
        Public Property Type As String

        <DataMember(IsRequired:=True, Order:=7), DateValidator(False)>
        Public Property DateIn As DateTime

        <DataMember(IsRequired:=False, Order:=8), StringValidator(13, False)>
        Public Property DocNum As String

        <DataMember(IsRequired:=False, Order:=9), StringValidator(12, False)>
        Public Property PartnerCode As String

        <DataMember(IsRequired:=False, Order:=10), StringValidator(12, False)>
        Public Property PartnerAccount As String

        <DataMember(IsRequired:=False, Order:=12), StringValidator(20, False)>
        Public Property InvoiceNumber As String

        ''' <summary>
        ''' Nullable, unlike DateIn, so an omitted invoice date stays Nothing and InitializeDocument
        ''' passes it on as Nothing.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13), DateValidator(False)>
        Public Property InvoiceDate As Date?

        <DataMember(IsRequired:=True, Order:=14), StringValidator(3)>
        Public Property Department As String

        <DataMember(IsRequired:=True, Order:=15), StringValidator(12)>
        Public Property ResponsePersonCode As String

        <DataMember(IsRequired:=False, Order:=16), DateValidator(False)>
        Public Property ExpDate As Date?

        <DataMember(IsRequired:=True, Order:=17), NumberValidator(4, 0)>
        Public Property FinUsefulLife As Short

        <DataMember(IsRequired:=True, Order:=18), NumberValidator(16, 2)>
        Public Property FinBalSum As Decimal

        ''' <summary>
        ''' Optional numeric members default to zero when omitted from the XML, and that zero is
        ''' what InitializeDocument copies onto the business object.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=19), NumberValidator(16, 2, False)>
        Public Property FinDepSum As Decimal

        <DataMember(IsRequired:=False, Order:=20), NumberValidator(16, 2, False)>
        Public Property FinLiqSum As Decimal

        <DataMember(IsRequired:=True, Order:=21)>
        Public Property FinIsDepreciate As Boolean

        <DataMember(IsRequired:=False, Order:=22), NumberValidator(4, 0, False)>
        Public Property TaxUsefulLife As Short

        <DataMember(IsRequired:=False, Order:=23), NumberValidator(16, 2, False)>
        Public Property TaxBalSum As Decimal

        <DataMember(IsRequired:=False, Order:=24), NumberValidator(16, 2, False)>
        Public Property TaxDepSum As Decimal

        <DataMember(IsRequired:=False, Order:=25), NumberValidator(16, 2, False)>
        Public Property TaxLiqSum As Decimal

        <DataMember(IsRequired:=True, Order:=26)>
        Public Property TaxIsDepreciate As Boolean

        <DataMember(IsRequired:=False, Order:=31), StringValidator(1, False)>
        Public Property VATType As String

        <DataMember(IsRequired:=False, Order:=32), StringValidator(12, False)>
        Public Property BalSyntAccount As String

        <DataMember(IsRequired:=False, Order:=33), StringValidator(12, False)>
        Public Property DepSyntAccount As String

        <DataMember(IsRequired:=False, Order:=34), StringValidator(12, False)>
        Public Property ExpSyntAccount As String

        <DataMember(IsRequired:=False, Order:=38), StringValidator(12, False)>
        Public Property AnalyticGroup1 As String

        <DataMember(IsRequired:=False, Order:=39), StringValidator(12, False)>
        Public Property AnalyticGroup2 As String

        <DataMember(IsRequired:=False, Order:=40), NumberValidator(4, 0, False)>
        Public Property MakeYear As Short

        <DataMember(IsRequired:=False, Order:=41), StringValidator(20, False)>
        Public Property SerialNum As String

        <DataMember(IsRequired:=False, Order:=42), StringValidator(25, False)>
        Public Property Passport As String

        <DataMember(IsRequired:=False, Order:=43), StringValidator(20, False)>
        Public Property Brand As String

        <DataMember(IsRequired:=False, Order:=44), StringValidator(255, False)>
        Public Property Description As String

        <DataMember(IsRequired:=False, Order:=45), StringValidator(50, False)>
        Public Property Maker As String

        ''' <summary>
        ''' Order 1000 keeps attachments after every other element; when absent, the array stays
        ''' Nothing and is handed to AttachmentsManager.Import as such.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=1000)>
        Public Property Attachments() As Attachment()

        <OnDeserialized()>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
        End Sub

        ''' <summary>
        ''' Kept off the COM interface while the rest of the class stays visible.
        ''' </summary>
        <ComVisible(False)>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            ' The request is built first because its MakeDraft flag feeds the validation call.
            Dim sr As StoreRequest = CreateStoreRequest(mode)
            ' Validation runs before anything is copied or stored, with a flag that is True when
            ' the request makes a draft or the document is marked deleted.
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            ' DirectCast throws InvalidCastException unless bosBase really is a
            ' BusinessObjectsServer.
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim bObj As New BusinessObjects.InvNum(bos)
            InitializeDocument(bos, bObj)
            StoreDocument(bos, bObj, sr, False)
            ' Runs only after StoreDocument returns and is keyed by bObj.DocISN, so an exception
            ' while storing leaves the attachments unimported.
            Dim am As New Core.Attachments.AttachmentsManager(bosBase)
            am.Import(bObj.DocISN, Attachments)
        End Sub

        ''' <summary>
        ''' Copies each exchange member onto the business object. Several names differ between the
        ''' two sides: Name goes to Caption, LongName to FullCaption, PartnerAccount to
        ''' PartnerSyntAcc, FinUsefulLife to FinUslLife and TaxUsefulLife to TaxUslLife. Keep these
        ''' pairings in mind when adding or renaming a field.
        ''' </summary>
        Protected Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.InvNum)
            With doc
                .InvNumCode = InvNumCode
                .Card = Card
                .Caption = Name
                .FullCaption = LongName
                .Type = Type
                .PartnerCode = PartnerCode
                .PartnerSyntAcc = PartnerAccount
                .Department = Department
                .ResponsePersonCode = ResponsePersonCode
                .DateIn = DateIn
                .DocNum = DocNum
                .Maker = Maker
                .MakeYear = MakeYear
                .SerialNum = SerialNum
                .Passport = Passport
                .Brand = Brand
                .Description = Description
                .BalSyntAccount = BalSyntAccount
                .DepSyntAccount = DepSyntAccount
                .ExpSyntAccount = ExpSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                ' ExpDate is assigned only when it has a value, so an absent date leaves the
                ' business object's own ExpDate as it was, whereas InvoiceDate below is copied
                ' even when Nothing.
                If ExpDate IsNot Nothing Then
                    If ExpDate.HasValue Then .ExpDate = ExpDate
                End If
                .InvoiceNumber = InvoiceNumber
                .InvoiceDate = InvoiceDate
                .VATType = VATType
                .FinUslLife = FinUsefulLife
                .FinBalSum = FinBalSum
                .FinDepSum = FinDepSum
                .FinLiqSum = FinLiqSum
                .FinIsDepreciate = FinIsDepreciate
                .TaxUslLife = TaxUsefulLife
                .TaxBalSum = TaxBalSum
                .TaxDepSum = TaxDepSum
                .TaxLiqSum = TaxLiqSum
                .TaxIsDepreciate = TaxIsDepreciate
            End With
        End Sub

#End Region

    End Class

End Namespace
