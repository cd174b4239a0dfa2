Namespace InternetBank
    ''' <summary>
    ''' This Namespace and every member Name form the wire contract with the import service.
    ''' Changing either stops values from matching, while the property names can change freely.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class AccountTransactionResponse

        ''' <summary>
        ''' DataMember sits on the private fields. The serializer reads and writes them directly,
        ''' and the property setters are never called.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="OperationDate" )> _
        Private mOperationDate As Date

        ''' <summary>
        ''' Only fields marked with DataMember travel, and with no Order set DataContractSerializer
        ''' writes them alphabetically by Name: Comment, CorrespondentAccount, CorrespondentName,
        ''' CreditAmount, CreditAmountAMD, DebitAmount, DebitAmountAMD, DocumentID, DocumentNumber,
        ''' OperationDate, OperationType, TransactionID. Reordering these field declarations changes
        ''' nothing on the wire, but renaming a Name moves its element.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="DebitAmount" )> _
        Private mDebitAmount As Decimal

        ''' <summary>
        ''' DebitAmountAMD and CreditAmountAMD are separate members from DebitAmount and
        ''' CreditAmount. Each travels under its exact name.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="DebitAmountAMD" )> _
        Private mDebitAmountAMD As Decimal

        ''' <summary>
        ''' Nothing in this class ties CreditAmount to DebitAmount or either of them to its AMD
        ''' counterpart. Each is read exactly as sent, so one transaction can carry non-zero values
        ''' in all four, and a missing amount reads the same as an explicit 0.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="CreditAmount" )> _
        Private mCreditAmount As Decimal

        <Runtime.Serialization.DataMemberAttribute( Name:="CreditAmountAMD" )> _
        Private mCreditAmountAMD As Decimal

        ''' <summary>
        ''' OperationType is a free string with no set of allowed values checked here, so any
        ''' comparison against it depends on the exact text the service sends, including case.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="OperationType" )> _
        Private mOperationType As String

        <Runtime.Serialization.DataMemberAttribute( Name:="Comment" )> _
        Private mComment As String

        ''' <summary>
        ''' Account numbers are held as strings, so leading zeros and separators survive exactly as
        ''' sent.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="CorrespondentAccount" )> _
        Private mCorrespondentAccount As String

        <Runtime.Serialization.DataMemberAttribute( Name:="CorrespondentName" )> _
        Private mCorrespondentName As String

        <Runtime.Serialization.DataMemberAttribute( Name:="DocumentNumber" )> _
        Private mDocumentNumber As String

        ''' <summary>
        ''' TransactionID is a string while DocumentID below is a Guid. They are separate members,
        ''' and nothing here requires either of them to be filled.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="TransactionID" )> _
        Private mTransactionID As String

        ''' <summary>
        ''' This is a non-nullable Guid. An absent value arrives as Guid.Empty, not Nothing.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute( Name:="DocumentID" )> _
        Private mDocumentID As Guid

        ''' <summary>
        ''' DataContractSerializer does not run this constructor when it creates an instance from a
        ''' message.
        ''' </summary>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' Every property here only reads or writes its backing field, with no validation or
        ''' conversion, so a value set is exactly what the serializer writes. An OperationDate
        ''' missing from the message stays Date.MinValue.
        ''' </summary>
        Public Property OperationDate() As Date
            Get
                Return Me.mOperationDate
            End Get
            Set(ByVal value As Date)
                Me.mOperationDate = value
            End Set
        End Property

        Public Property DebitAmount() As Decimal
            Get
                Return Me.mDebitAmount
            End Get
            Set(ByVal value As Decimal)
                Me.mDebitAmount = value
            End Set
        End Property

        Public Property DebitAmountAMD() As Decimal
            Get
                Return Me.mDebitAmountAMD
            End Get
            Set(ByVal value As Decimal)
                Me.mDebitAmountAMD = value
            End Set
        End Property

        Public Property CreditAmount() As Decimal
            Get
                Return Me.mCreditAmount
            End Get
            Set(ByVal value As Decimal)
                Me.mCreditAmount = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other amounts, CreditAmountAMD is a Decimal, so a value such as 0.1 round-trips
        ''' exactly rather than being rounded as a floating-point number would be.
        ''' </summary>
        Public Property CreditAmountAMD() As Decimal
            Get
                Return Me.mCreditAmountAMD
            End Get
            Set(ByVal value As Decimal)
                Me.mCreditAmountAMD = value
            End Set
        End Property

        Public Property OperationType() As String
            Get
                Return Me.mOperationType
            End Get
            Set(ByVal value As String)
                Me.mOperationType = value
            End Set
        End Property

        Public Property Comment() As String
            Get
                Return Me.mComment
            End Get
            Set(ByVal value As String)
                Me.mComment = value
            End Set
        End Property

        Public Property CorrespondentAccount() As String
            Get
                Return Me.mCorrespondentAccount
            End Get
            Set(ByVal value As String)
                Me.mCorrespondentAccount = value
            End Set
        End Property

        Public Property CorrespondentName() As String
            Get
                Return Me.mCorrespondentName
            End Get
            Set(ByVal value As String)
                Me.mCorrespondentName = value
            End Set
        End Property

        Public Property DocumentNumber() As String
            Get
                Return Me.mDocumentNumber
            End Get
            Set(ByVal value As String)
                Me.mDocumentNumber = value
            End Set
        End Property

        Public Property TransactionID() As String
            Get
                Return Me.mTransactionID
            End Get
            Set(ByVal value As String)
                Me.mTransactionID = value
            End Set
        End Property

        Public Property DocumentID() As Guid
            Get
                Return Me.mDocumentID
            End Get
            Set(ByVal value As Guid)
                Me.mDocumentID = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Account balance contract. Fields absent from the message keep their defaults: 0 for the
    ''' amounts, Nothing for the strings.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class AccountBalanceResponse

        ''' <summary>
        ''' AvailableBalance and Balance are independent members. For example, a message with
        ''' Balance 500 and no AvailableBalance reads back with AvailableBalance 0. The wire order
        ''' is AvailableBalance, Balance, EName, Name, Number, which is also their declaration order
        ''' here, but only the Names decide it.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="AvailableBalance")> _
        Private mAvailableBalance As Decimal

        <Runtime.Serialization.DataMemberAttribute(Name:="Balance")> _
        Private mBalance As Decimal

        ''' <summary>
        ''' EName and Name are independent strings, so either may be Nothing while the other is
        ''' filled.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="EName")> _
        Private mEName As String

        <Runtime.Serialization.DataMemberAttribute(Name:="Name")> _
        Private mName As String

        <Runtime.Serialization.DataMemberAttribute(Name:="Number")> _
        Private mNumber As String


        ''' <summary>
        ''' The body is empty, and because deserialization skips constructors, anything placed here
        ''' would affect only instances made with New.
        ''' </summary>
        Public Sub New()

        End Sub


        Public Property AvailableBalance() As Decimal
            Get
                Return Me.mAvailableBalance
            End Get
            Set(ByVal value As Decimal)
                Me.mAvailableBalance = value
            End Set
        End Property

        ''' <summary>
        ''' The property order differs from the field order, with EName before Balance. This has no
        ''' effect on the wire because the properties are not data members.
        ''' </summary>
        Public Property EName() As String
            Get
                Return Me.mEName
            End Get
            Set(ByVal value As String)
                Me.mEName = value
            End Set
        End Property

        Public Property Balance() As Decimal
            Get
                Return Me.mBalance
            End Get
            Set(ByVal value As Decimal)
                Me.mBalance = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.mName
            End Get
            Set(ByVal value As String)
                Me.mName = value
            End Set
        End Property

        Public Property Number() As String
            Get
                Return Me.mNumber
            End Get
            Set(ByVal value As String)
                Me.mNumber = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' The field initializers below run only for instances made with New. A deserialized instance
    ''' whose message omits a string member holds Nothing, not String.Empty.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class LocalPaymentRequest

        ''' <summary>
        ''' Guid.Empty here means no document id has been set.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentId")> _
        Private mDocId As Guid = Guid.Empty

        ''' <summary>
        ''' EmitDefaultValue is left at its default, so a request built with New writes these
        ''' String.Empty values as empty elements. A string set to Nothing through a property is
        ''' still written, as a nil element.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentNumber")> _
        Private mDocNum As String = String.Empty

        ''' <summary>
        ''' With no initializer, an unset DocumentDate is Date.MinValue.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentDate")> _
        Private mDocDate As Date

        ''' <summary>
        ''' The wire order for this contract is Amount, Currency, Details, DocumentDate, DocumentId,
        ''' DocumentNumber, PayerAccount, ReceiverAccount, ReceiverName, SocialCard, TaxCode.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="PayerAccount")> _
        Private mPayerAcc As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="ReceiverName")> _
        Private mRecName As String = String.Empty

        ''' <summary>
        ''' Amount has no initializer, so it starts at 0. The setter accepts any Decimal, including
        ''' 0 and negative values, without checks.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Amount")> _
        Private mAmount As Decimal

        ''' <summary>
        ''' Currency is free text. Nothing here checks it against a list of codes or links it to
        ''' Amount.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Currency")> _
        Private mCurrency As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Details")> _
        Private mDetails As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="ReceiverAccount")> _
        Private mRecAcc As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="TaxCode")> _
        Private mTaxCode As String = String.Empty

        ''' <summary>
        ''' TaxCode and SocialCard start as String.Empty for New instances but as Nothing for
        ''' deserialized ones, so an absent value shows as either one, depending on how the instance
        ''' was made.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="SocialCard")> _
        Private mSocialCard As String = String.Empty


        ''' <summary>
        ''' VB runs the field initializers above as part of this constructor, so every New instance
        ''' gets them even though the body is empty.
        ''' </summary>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' The backing member travels as DocumentId. XML element names are case-sensitive, so it
        ''' does not match the DocumentID member of AccountTransactionResponse.
        ''' </summary>
        Public Property DocumentId() As Guid
            Get
                Return Me.mDocId
            End Get
            Set(ByVal value As Guid)
                Me.mDocId = value
            End Set
        End Property

        Public Property DocumentNumber() As String
            Get
                Return Me.mDocNum
            End Get
            Set(ByVal value As String)
                Me.mDocNum = value
            End Set
        End Property

        Public Property DocumentDate() As Date
            Get
                Return Me.mDocDate
            End Get
            Set(ByVal value As Date)
                Me.mDocDate = value
            End Set
        End Property

        Public Property PayerAccount() As String
            Get
                Return Me.mPayerAcc
            End Get
            Set(ByVal value As String)
                Me.mPayerAcc = value
            End Set
        End Property

        Public Property ReceiverName() As String
            Get
                Return Me.mRecName
            End Get
            Set(ByVal value As String)
                Me.mRecName = value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return Me.mAmount
            End Get
            Set(ByVal value As Decimal)
                Me.mAmount = value
            End Set
        End Property

        Public Property Currency() As String
            Get
                Return Me.mCurrency
            End Get
            Set(ByVal value As String)
                Me.mCurrency = value
            End Set
        End Property

        Public Property Details() As String
            Get
                Return Me.mDetails
            End Get
            Set(ByVal value As String)
                Me.mDetails = value
            End Set
        End Property

        Public Property ReceiverAccount() As String
            Get
                Return Me.mRecAcc
            End Get
            Set(ByVal value As String)
                Me.mRecAcc = value
            End Set
        End Property

        Public Property TaxCode() As String
            Get
                Return Me.mTaxCode
            End Get
            Set(ByVal value As String)
                Me.mTaxCode = value
            End Set
        End Property

        Public Property SocialCard() As String
            Get
                Return Me.mSocialCard
            End Get
            Set(ByVal value As String)
                Me.mSocialCard = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Like LocalPaymentRequest, but with a list of receivers in Rows instead of a single receiver.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class MultiplePaymentRequest

        ''' <summary>
        ''' This class declares no constructor, so VB supplies a public parameterless one. It runs
        ''' these initializers for New, but, as in LocalPaymentRequest, they are skipped on
        ''' deserialization.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentId")> _
        Private mDocId As Guid = Guid.Empty

        ''' <summary>
        ''' The wire order here is Amount, Currency, Details, DocumentDate, DocumentId,
        ''' DocumentNumber, PayerAccount, Rows, SocialCard, TaxCode.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentNumber")> _
        Private mDocNum As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="DocumentDate")> _
        Private mDocDate As Date

        <Runtime.Serialization.DataMemberAttribute(Name:="PayerAccount")> _
        Private mPayerAcc As String = String.Empty

        ''' <summary>
        ''' Amount is stored on its own and is not computed from Rows. With two rows of 100 and 50,
        ''' it still reads 0 unless a caller sets it, and nothing checks that it matches the rows'
        ''' total.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Amount")> _
        Private mAmount As Decimal

        <Runtime.Serialization.DataMemberAttribute(Name:="Currency")> _
        Private mCurrency As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Details")> _
        Private mDetails As String = String.Empty

        ''' <summary>
        ''' New instances start with an empty list. A deserialized message without Rows leaves this
        ''' Nothing, and the setter also accepts Nothing.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Rows")> _
        Private mRows As New List( Of MultiplePaymentRequestRow )

        <Runtime.Serialization.DataMemberAttribute(Name:="TaxCode")> _
        Private mTaxCode As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="SocialCard")> _
        Private mSocialCard As String = String.Empty


        Public Property DocumentId() As Guid
            Get
                Return Me.mDocId
            End Get
            Set(ByVal value As Guid)
                Me.mDocId = value
            End Set
        End Property

        Public Property DocumentNumber() As String
            Get
                Return Me.mDocNum
            End Get
            Set(ByVal value As String)
                Me.mDocNum = value
            End Set
        End Property

        Public Property DocumentDate() As Date
            Get
                Return Me.mDocDate
            End Get
            Set(ByVal value As Date)
                Me.mDocDate = value
            End Set
        End Property

        Public Property PayerAccount() As String
            Get
                Return Me.mPayerAcc
            End Get
            Set(ByVal value As String)
                Me.mPayerAcc = value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return Me.mAmount
            End Get
            Set(ByVal value As Decimal)
                Me.mAmount = value
            End Set
        End Property

        Public Property Currency() As String
            Get
                Return Me.mCurrency
            End Get
            Set(ByVal value As String)
                Me.mCurrency = value
            End Set
        End Property

        Public Property Details() As String
            Get
                Return Me.mDetails
            End Get
            Set(ByVal value As String)
                Me.mDetails = value
            End Set
        End Property

        ''' <summary>
        ''' The getter hands out the live list, so Rows.Add on the result changes this request
        ''' directly. For a deserialized request whose message had no Rows, it returns Nothing, and
        ''' For Each or Add on that result throws a NullReferenceException.
        ''' </summary>
        Public Property Rows() As List( Of MultiplePaymentRequestRow )
            Get
                Return Me.mRows
            End Get
            Set(ByVal value As List( Of MultiplePaymentRequestRow ))
                ' This replaces the list reference. A caller still holding the old list no longer
                ' changes this request.
                Me.mRows = value
            End Set
        End Property

        Public Property TaxCode() As String
            Get
                Return Me.mTaxCode
            End Get
            Set(ByVal value As String)
                Me.mTaxCode = value
            End Set
        End Property

        Public Property SocialCard() As String
            Get
                Return Me.mSocialCard
            End Get
            Set(ByVal value As String)
                Me.mSocialCard = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' One receiver of a MultiplePaymentRequest.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class MultiplePaymentRequestRow

        ''' <summary>
        ''' The field mReceiver backs ReceiverName, and only the element Name must match the
        ''' service. A row's wire order is Amount, ReceiverAccount, ReceiverName. As in the request
        ''' classes, these String.Empty initializers apply only to rows made with New.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="ReceiverName")> _
        Private mReceiver As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="ReceiverAccount")> _
        Private mRecAcc As String = String.Empty

        ''' <summary>
        ''' A row's Amount defaults to 0 and is independent of the parent request's Amount.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Amount")> _
        Private mAmount As Decimal


        Public Property ReceiverName() As String
            Get
                Return Me.mReceiver
            End Get
            Set(ByVal value As String)
                Me.mReceiver = value
            End Set
        End Property

        Public Property ReceiverAccount() As String
            Get
                Return Me.mRecAcc
            End Get
            Set(ByVal value As String)
                Me.mRecAcc = value
            End Set
        End Property

        ''' <summary>
        ''' These setters store whatever they receive, so a row with an empty ReceiverAccount or an
        ''' Amount of 0 is accepted without complaint.
        ''' </summary>
        Public Property Amount() As Decimal
            Get
                Return Me.mAmount
            End Get
            Set(ByVal value As Decimal)
                Me.mAmount = value
            End Set
        End Property

    End Class

End Namespace
