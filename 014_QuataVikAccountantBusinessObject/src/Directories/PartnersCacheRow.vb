' Holds one partner's cached data as a read-only snapshot: every value is set once by the
' constructor and exposed through get-only properties, so reflecting a change needs a new
' instance. Matched lets code working through IMatchedUpdateKey pick out this row by partner id.
' GetReferenceValue serves reference lookups by name. It answers the listed Part-prefixed names
' from the fixed properties. Every other name, with its first four characters removed, goes to the
' base row's indexer over schema-defined columns.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Directories
    Public Class PartnersCacheRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' The key must be a boxed Integer partner id. DirectCast does no conversion, so a Long,
        ''' Short or String key throws InvalidCastException instead of comparing.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return DirectCast(Key, Integer) = PartID
        End Function

        Private mPartID As Integer

        ''' <summary>
        ''' Partner id compared by Matched. It has no case in GetReferenceValue, so a reference
        ''' named PartID reaches the base indexer as ID.
        ''' </summary>
        Public ReadOnly Property PartID() As Integer
            Get
                PartID = mPartID
            End Get
        End Property

        Private mPartCode As String

        Public ReadOnly Property PartCode() As String
            Get
                PartCode = mPartCode
            End Get
        End Property

        Private mCaption As String

        Public ReadOnly Property Caption() As String
            Get
                Caption = mCaption
            End Get
        End Property

        Private mFullCaption As String

        Public ReadOnly Property FullCaption() As String
            Get
                FullCaption = mFullCaption
            End Get
        End Property

        Private mTypeCaption As String

        Public ReadOnly Property TypeCaption() As String
            Get
                TypeCaption = mTypeCaption
            End Get
        End Property

        Private mType As String

        Public ReadOnly Property Type() As String
            Get
                Type = mType
            End Get
        End Property

        ''' <summary>
        ''' The empty-string initializer is always replaced by the constructor's groupPath argument,
        ''' so a caller passing Nothing leaves this Nothing.
        ''' </summary>
        Private mGroupPath As String = ""

        Public ReadOnly Property GroupPath() As String
            Get
                GroupPath = mGroupPath
            End Get
        End Property

        ''' <summary>
        ''' VATPayer is answered by GetReferenceValue as PartVATPayer. Foreign, GroupPath and
        ''' PartStateRegister have no case and go to the base indexer, e.g. PartForeign looks up
        ''' Foreign.
        ''' </summary>
        Private mVATPayer As Boolean

        Public ReadOnly Property VATPayer() As Boolean
            Get
                VATPayer = mVATPayer
            End Get
        End Property

        Private mForeign As Boolean

        Public ReadOnly Property Foreign() As Boolean
            Get
                Foreign = mForeign
            End Get
        End Property

        Private mTaxCode As String

        Public ReadOnly Property TaxCode() As String
            Get
                TaxCode = mTaxCode
            End Get
        End Property

        ''' <summary>
        ''' There is no setter, so this keeps the constructed value even after the account
        ''' procedures change the partner's default account; a new instance is needed to see the
        ''' change.
        ''' </summary>
        Private mDefaultSettlAcc As String

        Public ReadOnly Property DefaultSettlAcc() As String
            Get
                DefaultSettlAcc = mDefaultSettlAcc
            End Get
        End Property

        Private mOtherSettlAcc1 As String

        Public ReadOnly Property OtherSettlAcc1() As String
            Get
                OtherSettlAcc1 = mOtherSettlAcc1
            End Get
        End Property

        Private mOtherSettlAcc2 As String

        Public ReadOnly Property OtherSettlAcc2() As String
            Get
                OtherSettlAcc2 = mOtherSettlAcc2
            End Get
        End Property

        Private mPassport As String

        Public ReadOnly Property Passport() As String
            Get
                Passport = mPassport
            End Get
        End Property

        Private mEmail As String

        Public ReadOnly Property Email() As String
            Get
                Email = mEmail
            End Get
        End Property

        Private mPartStateRegister As String

        Public ReadOnly Property PartStateRegister() As String
            Get
                PartStateRegister = mPartStateRegister
            End Get
        End Property

        Private mContract As String

        Public ReadOnly Property Contract() As String
            Get
                Contract = mContract
            End Get
        End Property

        ''' <summary>
        ''' An empty value boxes to Nothing when GetReferenceValue returns it, so callers get
        ''' Nothing rather than a DateTime.
        ''' </summary>
        Private mContractDate As Nullable(Of DateTime)

        Public ReadOnly Property ContractDate() As Nullable(Of DateTime)
            Get
                ContractDate = mContractDate
            End Get
        End Property

        ''' <summary>
        ''' Stored as given with no range check; GetReferenceValue returns it boxed as Decimal.
        ''' </summary>
        Private mSaleDiscountPercent As Decimal

        Public ReadOnly Property SaleDiscountPercent() As Decimal
            Get
                SaleDiscountPercent = mSaleDiscountPercent
            End Get
        End Property

        Private mAddress As String

        Public ReadOnly Property Address() As String
            Get
                Address = mAddress
            End Get
        End Property

        Private mBusinessAddress As String

        Public ReadOnly Property BusinessAddress() As String
            Get
                BusinessAddress = mBusinessAddress
            End Get
        End Property

        Private mOtherBusinessAddress1 As String

        Public ReadOnly Property OtherBusinessAddress1() As String
            Get
                OtherBusinessAddress1 = mOtherBusinessAddress1
            End Get
        End Property

        Private mOtherBusinessAddress2 As String

        Public ReadOnly Property OtherBusinessAddress2() As String
            Get
                OtherBusinessAddress2 = mOtherBusinessAddress2
            End Get
        End Property

        Private mManagerFIO As String

        Public ReadOnly Property ManagerFIO() As String
            Get
                ManagerFIO = mManagerFIO
            End Get
        End Property

        Private mManagerPost As String

        Public ReadOnly Property ManagerPost() As String
            Get
                ManagerPost = mManagerPost
            End Get
        End Property

        Private mChiefaccFIO As String

        Public ReadOnly Property ChiefaccFIO() As String
            Get
                ChiefaccFIO = mChiefaccFIO
            End Get
        End Property

        Private mChiefaccPost As String

        Public ReadOnly Property ChiefaccPost() As String
            Get
                ChiefaccPost = mChiefaccPost
            End Get
        End Property

        Private mMainAIM As String

        Public ReadOnly Property MainAIM() As String
            Get
                MainAIM = mMainAIM
            End Get
        End Property

        Private mPhone As String

        Public ReadOnly Property Phone() As String
            Get
                Phone = mPhone
            End Get
        End Property

        ''' <summary>
        ''' ActorId and the B2B state and counts below have no case in GetReferenceValue; a name
        ''' like PartActorId falls through to the base indexer as ActorId.
        ''' </summary>
        Private mActorID As Integer

        Public ReadOnly Property ActorId() As Integer
            Get
                ActorId = mActorID
            End Get
        End Property

        Private mb2bState As Byte

        Public ReadOnly Property Partnerb2bState() As Byte
            Get
                Partnerb2bState = mb2bState
            End Get
        End Property

        Private mb2bUserCount As Integer

        Public ReadOnly Property B2bUserCount() As Integer
            Get
                B2bUserCount = mb2bUserCount
            End Get
        End Property

        Private mb2bProductCount As Integer

        Public ReadOnly Property B2bProductCount() As Integer
            Get
                B2bProductCount = mb2bProductCount
            End Get
        End Property

        Private mBody As String

        Public ReadOnly Property Body() As String
            Get
                Body = mBody
            End Get
        End Property

        ''' <summary>
        ''' Copies each argument into its field with no checks or trimming, so Nothing strings stay
        ''' Nothing. The parameter order differs from the field order. foreign and vatPayer are
        ''' adjacent Booleans, so a positional call that swaps them still compiles. The schema goes
        ''' to the ExtendableRow base, whose indexer GetReferenceValue falls back on.
        ''' </summary>
        Public Sub New(ByVal partID As Integer, ByVal partCode As String, ByVal caption As String, ByVal fullCaption As String,
                       ByVal typeCaption As String, ByVal type As String, ByVal groupPath As String,
                       ByVal foreign As Boolean, ByVal vatPayer As Boolean, ByVal taxCode As String,
                       ByVal passport As String, ByVal email As String,
                       ByVal defaultSettlAcc As String, ByVal otherSettlAcc1 As String, ByVal otherSettlAcc2 As String,
                       ByVal contract As String, ByVal contractDate As Nullable(Of DateTime),
                       ByVal address As String, ByVal businessAddress As String, ByVal otherbusinessAddress1 As String, ByVal otherbusinessAddress2 As String,
                       ByVal partStateRegister As String, ByVal mainAIM As String, ByVal phone As String,
                       ByVal managerFIO As String, ByVal managerPost As String, ByVal chiefaccFIO As String, ByVal chiefaccPost As String,
                       ByVal saleDiscountPercent As Decimal, ByVal actorId As Integer,
                       ByVal partnerb2bstate As Byte, ByVal b2bUserCount As Integer, ByVal b2bProductCount As Integer,
                       ByVal body As String,
                       ByVal schema As ExtendableRowSchema)
            MyBase.New(schema)
            mPartID = partID
            mPartCode = partCode
            mCaption = caption
            mFullCaption = fullCaption
            mTypeCaption = typeCaption
            mType = type
            mGroupPath = groupPath
            mDefaultSettlAcc = defaultSettlAcc
            mOtherSettlAcc1 = otherSettlAcc1
            mOtherSettlAcc2 = otherSettlAcc2
            mForeign = foreign
            mTaxCode = taxCode
            mVATPayer = vatPayer
            mAddress = address
            mBusinessAddress = businessAddress
            mOtherBusinessAddress1 = otherbusinessAddress1
            mOtherBusinessAddress2 = otherbusinessAddress2
            mManagerFIO = managerFIO
            mManagerPost = managerPost
            mChiefaccFIO = chiefaccFIO
            mChiefaccPost = chiefaccPost
            mMainAIM = mainAIM
            mPhone = phone
            mEmail = email
            mPartStateRegister = partStateRegister
            mPassport = passport
            mContract = contract
            mContractDate = contractDate
            mSaleDiscountPercent = saleDiscountPercent
            mActorID = actorId
            mb2bState = partnerb2bstate
            mb2bUserCount = b2bUserCount
            mb2bProductCount = b2bProductCount
            mBody = body
        End Sub

        ''' <summary>
        ''' A name matching no case loses its first four characters before the indexer lookup,
        ''' whether or not it starts with Part: PartGroupPath becomes GroupPath, but Foreign becomes
        ''' ign. A name shorter than four characters makes Substring throw
        ''' ArgumentOutOfRangeException, and Nothing throws NullReferenceException.
        ''' </summary>
        Public Function GetReferenceValue(name As String) As Object
            ' The case labels follow their own spelling, not the property names, e.g. PartMainAim
            ' and PartChiefAccFIO. PartCaption returns Caption. Value-type results such as
            ' VATPayer and SaleDiscountPercent come back boxed.
            Select Case name
                Case "PartCode"
                    Return PartCode
                Case "PartCaption"
                    Return Caption
                Case "PartFullCaption"
                    Return FullCaption
                Case "PartType"
                    Return Type
                Case "PartTypeCaption"
                    Return TypeCaption
                Case "PartTaxCode"
                    Return TaxCode
                Case "PartVATPayer"
                    Return VATPayer
                Case "PartPhone"
                    Return Phone
                Case "PartEmail"
                    Return Email
                Case "PartPassport"
                    Return Passport
                Case "PartAddress"
                    Return Address
                Case "PartBusinessAddress"
                    Return BusinessAddress
                Case "PartOtherBusinessAddress1"
                    Return OtherBusinessAddress1
                Case "PartOtherBusinessAddress2"
                    Return OtherBusinessAddress2
                Case "PartDefaultSettlAcc"
                    Return DefaultSettlAcc
                Case "PartOtherSettlAcc1"
                    Return OtherSettlAcc1
                Case "PartOtherSettlAcc2"
                    Return OtherSettlAcc2
                Case "PartManagerFIO"
                    Return ManagerFIO
                Case "PartManagerPost"
                    Return ManagerPost
                Case "PartChiefAccFIO"
                    Return ChiefaccFIO
                Case "PartChiefAccPost"
                    Return ChiefaccPost
                Case "PartMainAim"
                    Return MainAIM
                Case "PartContract"
                    Return Contract
                Case "PartContractDate"
                    Return ContractDate
                Case "PartSaleDiscountPercent"
                    Return SaleDiscountPercent
            End Select
            ' Defer to base class's implementation to return value from the default set of columns
            Return Me(name.Substring("Part".Length))
        End Function

    End Class

End Namespace
