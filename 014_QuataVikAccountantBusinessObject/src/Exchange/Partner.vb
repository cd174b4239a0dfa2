' Carries one partner record in the exchange format and writes it into the accountant
' business-object Partner. Each field is a serialized data member with length, trim or date
' validator attributes. Import builds a new partner from every field, adds its settlement accounts
' and business address rows, stores it with IsImported set, copies the assigned PartID back into
' PartnerID and then imports the attachments against the stored document. ImportSettlAcc and Edit
' both use Code to look up an existing partner. ImportSettlAcc appends one bank account, and Edit
' overwrites only the fields that carry a non-blank value.
Imports QuataVik.Core
Imports System.Runtime.Serialization
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Attachments


Namespace Exchange

    ''' <summary>
    ''' Գործընկեր
    ''' </summary>
    <DataContract([Namespace]:="http://www.example-vendor.example/Accountant/6.0")>
    Public Class Partner
        Inherits ExchangeBase

        ''' <summary>
        ''' Գործընկերոջ կոդ
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property Code As String = ""

        ''' <summary>
        ''' Կարճ անվանում
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)> _
        <StringValidator(50, True, TrimMode.All)> _
        Public Property Name As String = ""

        ''' <summary>
        ''' Լրիվ անվանում
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property LongName As String = ""

        ''' <summary>
        ''' Տեսակ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=3)> _
        <StringValidator(5, False, TrimMode.Right)> _
        Public Property Type As String = ""

        ''' <summary>
        ''' Արտերկրի գործընկեր
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=4)> _
        Public Property Foreign As Boolean

        ''' <summary>
        ''' Հաշվառման կոդ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=5)> _
        <StringValidator(20, False, TrimMode.All)> _
        Public Property TaxCode As String = ""

        ''' <summary>
        ''' Ավելացված արժեքի հարկ վճարող
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=6)> _
        Public Property VATPayer As Boolean

        ''' <summary>
        ''' Գտնվելու վայր (Փոստային հասցե)
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=7, EmitDefaultValue:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Address As String = ""

        ''' <summary>
        ''' Գործունեության հասցե
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=8, EmitDefaultValue:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property BusinessAddress As String = ""

        ''' <summary>
        ''' Ղեկավարի անունը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=9, EmitDefaultValue:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property ManagerName As String = ""

        ''' <summary>
        ''' Ղեկավարի պաշտոնը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=10, EmitDefaultValue:=False)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property ManagerPosition As String = ""

        ''' <summary>
        ''' Գլխավոր հաշվապահի անունը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=11, EmitDefaultValue:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property ChiefAccountantName As String = ""

        ''' <summary>
        ''' Գլխավոր հաշվապահի պաշտոնը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=12, EmitDefaultValue:=False)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property ChiefAccountantPosition As String = ""

        ''' <summary>
        ''' Գործունեության հիմնական ուղղությունը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13, EmitDefaultValue:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property MainAim As String = ""

        ''' <summary>
        ''' Հեռախոսահամար
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=14, EmitDefaultValue:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property Phone As String = ""

        ''' <summary>
        ''' Էլեկտրոնային փոստ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=15)> _
        <StringValidator(129, False, TrimMode.All)>
        Public Property Email As String = ""

        ''' <summary>
        ''' Պետական գրանցման տվյալներ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=16, EmitDefaultValue:=False)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property StateRegister As String = ""

        ''' <summary>
        ''' Անձնագրի տվյալներ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=17, EmitDefaultValue:=False)> _
        <StringValidator(32, False, TrimMode.All)> _
        Public Property Passport As String = ""

        ''' <summary>
        ''' Պայմանագիր (տվյալներ)
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=18, EmitDefaultValue:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property Contract As String = ""

        ''' <summary>
        ''' Պայմանագրի կնքման ամսաթիվ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=19)> _
        <DateValidator(False)> _
        Public Property ContractDate As Date?

        ''' <summary>
        ''' Վաճառքի զեղչի տոկոսը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=20)> _
        Public Property SaleDiscountPercent As Decimal = 0

        ''' <summary>
        ''' Գործընկերոջ բանկային հաշիվները
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=21, EmitDefaultValue:=False)> _
        Public Property SettlementAccounts As List(Of PartnerSettlementAccount)

        ''' <summary>
        ''' Գործընկերոջ գործունեության հասցեների ցուցակը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=22, EmitDefaultValue:=False)> _
        Public Property BusinessAddresses As List(Of PartnerBusinessAddressRow)

        ''' <summary>
        ''' Ապրանքը ստացողի վերաբերյալ տեղեկություններ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=23)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerAdditionalData As String = String.Empty

        ''' <summary>
        ''' Ապրանքը տեղափոխելու միջոցը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=24)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property BuyerShippingMethod As String = String.Empty

        ''' <summary>
        ''' Անձի անունը, ազգանունը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=25)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property ByWhomFIO As String = String.Empty

        ''' <summary>
        ''' Լիազորման համարը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=26)> _
        <StringValidator(255, False, TrimMode.All)>
        Public Property AuthorizationNumber As String = String.Empty

        ''' <summary>
        ''' Լիազորման ամսաթիվը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=27)> _
        <DateValidator(False)> _
        Public Property AuthorizationDate As Date?

        ''' <summary>
        ''' ActorID has no initializer other than 0, and EmitDefaultValue False leaves it out of the
        ''' serialized output while it is 0; Import passes it through unchanged to the business
        ''' object.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=28, EmitDefaultValue:=False)> _
        Public Property ActorID As Integer = 0

        ''' <summary>
        ''' Գործընկերոջ նույնականացուցիչը
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=29)> _
        Public Property PartnerID As Integer = -1

        ''' <summary>
        ''' Ֆորմայի լրացուցիչ դաշտեր
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=30)> _
        Public Property Extension As System.Xml.XmlNode()

        ''' <summary>
        ''' Կցորդներ
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=1000)> _
        Public Property Attachments As Attachment()

        ''' <summary>
        ''' Creates and stores a brand-new partner from every field of this object, then records the
        ''' new identifier in PartnerID and imports the attachments for the stored partner.
        ''' </summary>
        Public Overrides Sub Import(bos As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            ' Validation runs before any value is mapped or stored, unlike Edit, which calls it
            ' with True only after merging.
            DoAttributeValidations(False)

            Dim Part As New Accountant.BusinessObjects.Partner(bos)
            ' Exchange names map to differently named business-object members, for example Code to
            ' PartCode, Name to Caption, LongName to FullCaption, ManagerName to ManagerFIO and
            ' StateRegister to PartStateRegister; keep this mapping in step with Edit.
            Part.PartCode = Code
            Part.Caption = Name
            Part.FullCaption = LongName
            Part.Type = Type
            Part.Foreign = Foreign
            Part.TaxCode = TaxCode
            Part.VATPayer = VATPayer
            Part.Address = Address
            Part.BusinessAddress = BusinessAddress
            Part.ManagerFIO = ManagerName
            Part.ManagerPost = ManagerPosition
            Part.ChiefaccFIO = ChiefAccountantName
            Part.ChiefaccPost = ChiefAccountantPosition
            Part.MainAIM = MainAim
            Part.Phone = Phone
            Part.Email = Email
            Part.PartStateRegister = StateRegister
            Part.Passport = Passport
            Part.Contract = Contract
            Part.ContractDate = ContractDate
            Part.SaleDiscountPercent = SaleDiscountPercent
            Part.BuyerAdditionalData = BuyerAdditionalData
            Part.BuyerShippingMethod = BuyerShippingMethod
            Part.ByWhomFio = ByWhomFIO
            Part.AuthorizationDate = AuthorizationDate
            Part.AuthorizationNumber = AuthorizationNumber
            Part.ActorID = ActorID

            ' SettlementAccounts has no initializer and is omitted from output when empty, so it
            ' is Nothing unless the payload supplied it.
            If SettlementAccounts IsNot Nothing Then
                ' Only the first account in list order becomes the default; with three incoming
                ' accounts the first gets IsDefault True and the other two False, and an empty
                ' list yields no default.
                Dim isFirst = True
                For Each account In SettlementAccounts
                    Dim SettlAcc As New Accountant.BusinessObjects.Partner.PartnerSettlementAccount()
                    SettlAcc.SettlAccount = account.Account
                    SettlAcc.Caption = account.Name
                    SettlAcc.IsDefault = isFirst
                    Part.SettlementAccounts.Add(SettlAcc)
                    isFirst = False
                Next
            End If
            ' Only each row's Name is copied, as the Caption of a new business address row.
            If BusinessAddresses IsNot Nothing Then
                For Each item In BusinessAddresses
                    Dim BusinessAddressRow As New Accountant.BusinessObjects.Partner.PartnerBusinessAddressRow
                    BusinessAddressRow.Caption = item.Name
                    Part.PartnerBusinessAddresses.Add(BusinessAddressRow)
                Next
            End If

            ' Incoming Extension nodes are applied only when the business object reports that it
            ' has extension fields; otherwise they are ignored.
            If Part.HasExtension Then
                Part.Extension.FromExchange(Extension, False)
            End If
            Part.Store(New Core.StoreRequest() With {.IsImported = True})
            ' Read after Store, so PartnerID keeps its initial -1 until a successful Import and
            ' then holds the identifier the store assigned.
            Me.PartnerID = Part.PartID

            ' Attachments are imported after Store because they are keyed by the stored partner's
            ' DocISN.
            Dim attMan As New AttachmentsManager(bos)
            attMan.Import(Part.DocISN(), Attachments)

            Part = Nothing
        End Sub

        ''' <summary>
        ''' Adds one settlement account to the existing partner whose code is in Code, so Code must
        ''' be set on this object before the call.
        ''' </summary>
        Public Sub ImportSettlAcc(bos As Core.BusinessObjectsServerBase, account As String, name As String, isDefault As Boolean)
            Dim Part As New Accountant.BusinessObjects.Partner(DirectCast(bos, BusinessObjectsServer), Code, True)

            If Part Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, Code))
            End If

            Dim SettlAcc As New Accountant.BusinessObjects.Partner.PartnerSettlementAccount()
            SettlAcc.SettlAccount = account
            ' When the lookup also returns a blank bank name, Caption is left at the new account's
            ' default.
            If String.IsNullOrWhiteSpace(name) Then ' If Caption is empty, put the bank name found by the settlement account
                Dim bankName = DirectCast(bos, BusinessObjectsServer).CS.GetBankCaptionBySettlementAccount(account)
                If Not String.IsNullOrWhiteSpace(bankName) Then
                    SettlAcc.Caption = bankName
                End If
            Else
                SettlAcc.Caption = name
            End If
            ' The new account takes the caller's isDefault as given; the block below keeps the
            ' partner to a single default account when it is True.
            SettlAcc.IsDefault = isDefault

            'Եթե Default=1, ապա այն փոխարինում է արդեն գոյություն ունեցող Default-ին
            If isDefault Then
                ' This query is enumerated by Count and the index before the new account is
                ' appended, so the new default cannot match and be cleared.
                Dim oldDefaultSetlAcc = From SettleAccounts In Part.SettlementAccounts Where SettleAccounts.IsDefault Select SettleAccounts
                If oldDefaultSetlAcc.Count <> 0 Then
                    ' Only the first existing default is reset. For example, with A as default and
                    ' B not, adding C as default leaves A False and C True.
                    oldDefaultSetlAcc(0).IsDefault = False
                End If
            End If

            Part.SettlementAccounts.Add(SettlAcc)
            ' The partner is stored with IsImported set, as in Import and Edit.
            Part.Store(New Core.StoreRequest() With {.IsImported = True})
        End Sub

        ''' <summary>
        ''' Partially updates the partner found by Code. Blank strings and empty dates leave stored
        ''' values as they are, so Edit cannot clear a field. The three flags arrive as strings and
        ''' are applied only when they parse.
        ''' </summary>
        Public Sub Edit(bos As Core.BusinessObjectsServerBase, isForeign As String, isVATPayer As String, isSaleDiscountPercent As String)
            Dim boolRet As Boolean
            Dim Part As New Accountant.BusinessObjects.Partner(DirectCast(bos, BusinessObjectsServer), Code, True)
            ' A blank Name is filled back from the stored Caption, so this object ends up holding
            ' the name the partner keeps.
            If Not String.IsNullOrWhiteSpace(Name) Then
                Part.Caption = Name
            Else
                Name = Part.Caption
            End If
            If Not String.IsNullOrWhiteSpace(LongName) Then
                Part.FullCaption = LongName
            End If
            ' Boolean.TryParse accepts only "True" or "False" in any letter case; for example "1"
            ' or "yes" fails, and the stored flag is kept.
            If Not String.IsNullOrWhiteSpace(isForeign) AndAlso Boolean.TryParse(isForeign, boolRet) Then
                Part.Foreign = CBool(isForeign)
            End If
            ' Foreign is always refreshed from the partner, so after Edit it holds the resulting
            ' value whether or not the string was applied.
            Foreign = Part.Foreign
            If Not String.IsNullOrWhiteSpace(Type) Then
                Part.Type = Type
            End If
            If Not String.IsNullOrWhiteSpace(TaxCode) Then
                Part.TaxCode = TaxCode
            End If
            If Not String.IsNullOrWhiteSpace(isVATPayer) AndAlso Boolean.TryParse(isVATPayer, boolRet) Then
                Part.VATPayer = CBool(isVATPayer)
            End If
            ' VATPayer is written back from the partner in the same way as Foreign.
            VATPayer = Part.VATPayer
            If Not String.IsNullOrWhiteSpace(Address) Then
                Part.Address = Address
            End If
            If Not String.IsNullOrWhiteSpace(BusinessAddress) Then
                Part.BusinessAddress = BusinessAddress
            End If
            If Not String.IsNullOrWhiteSpace(ManagerName) Then
                Part.ManagerFIO = ManagerName
            End If
            If Not String.IsNullOrWhiteSpace(ManagerPosition) Then
                Part.ManagerPost = ManagerPosition
            End If
            If Not String.IsNullOrWhiteSpace(ChiefAccountantName) Then
                Part.ChiefaccFIO = ChiefAccountantName
            End If
            If Not String.IsNullOrWhiteSpace(ChiefAccountantPosition) Then
                Part.ChiefaccPost = ChiefAccountantPosition
            End If
            If Not String.IsNullOrWhiteSpace(StateRegister) Then
                Part.PartStateRegister = StateRegister
            End If
            If Not String.IsNullOrWhiteSpace(Passport) Then
                Part.Passport = Passport
            End If
            If Not String.IsNullOrWhiteSpace(MainAim) Then
                Part.MainAIM = MainAim
            End If
            If Not String.IsNullOrWhiteSpace(Phone) Then
                Part.Phone = Phone
            End If
            If Not String.IsNullOrWhiteSpace(Email) Then
                Part.Email = Email
            End If
            If Not String.IsNullOrWhiteSpace(Contract) Then
                Part.Contract = Contract
            End If
            ' Nullable dates are applied only when they have a value, so a missing date keeps the
            ' stored one.
            If ContractDate.HasValue Then
                Part.ContractDate = ContractDate
            End If
            If Not String.IsNullOrWhiteSpace(BuyerAdditionalData) Then
                Part.BuyerAdditionalData = BuyerAdditionalData
            End If
            If Not String.IsNullOrWhiteSpace(BuyerShippingMethod) Then
                Part.BuyerShippingMethod = BuyerShippingMethod
            End If
            If Not String.IsNullOrWhiteSpace(ByWhomFIO) Then
                Part.ByWhomFio = ByWhomFIO
            End If
            If Not String.IsNullOrWhiteSpace(AuthorizationNumber) Then
                Part.AuthorizationNumber = AuthorizationNumber
            End If
            If AuthorizationDate.HasValue Then
                Part.AuthorizationDate = AuthorizationDate
            End If
            ' IsNumeric followed by CDec converts the text using the current culture; for example
            ' "12.5" gives 12.5. The property on this object changes only in that case, and
            ' otherwise the partner keeps its stored discount.
            If Not String.IsNullOrWhiteSpace(isSaleDiscountPercent) AndAlso IsNumeric(isSaleDiscountPercent) Then
                SaleDiscountPercent = CDec(isSaleDiscountPercent)
                Part.SaleDiscountPercent = SaleDiscountPercent
            End If
            ' Validation runs after the merge and write-backs, just before Store, so it checks
            ' Name, Foreign, VATPayer and SaleDiscountPercent as they now stand.
            DoAttributeValidations(True)
            Part.Store(New Core.StoreRequest() With {.IsImported = True})
            Part = Nothing
        End Sub
    End Class

End Namespace
