' COM-visible classes that hand b2b data to COM clients, and the InvoiceForPayment document that
' is exchanged as XML. Signature, DocumentStatistics and DocumentStatisticsResult copy values out
' of internal b2bSubscriber and b2b objects through Friend constructors, so COM callers see only
' the copies. SignatureComWrapper and POLinesComWrapper give indexed access to a List that stays
' shared with its owner, so edits made through them change the owner's data. InvoiceForPayment and
' its POLine items are read by XmlSerializer through Parse, with dates carried as string
' properties and the *Specified properties leaving blank, zero or false values out of the XML.
' Invoice totals are sums over the lines and change only when RecalulateTotals is called.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.Guid("40EEDE90-B4F5-4986-B3E1-9F62AA1F5A20"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class Signature
    ''' <summary>
    ''' Full name of the signer (contents of signing certificate's Certificate Common Name field)
    ''' </summary>
    Public Property SignerCN As String
    ''' <summary>
    ''' Signature Date
    ''' </summary>
    Public Property CreationDate As Date
    ''' <summary>
    ''' Signature "binary" data
    ''' </summary>
    Public Property Serial As String
    ''' <summary>
    ''' Parameterless constructor for interop
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies the three values once, so later changes to the source signature do not reach this
    ''' object. The source's Date becomes CreationDate, and a Nothing argument fails on the first
    ''' read.
    ''' </summary>
    Friend Sub New(ByVal signature As b2bSubscriber.Signature)
        Me.SignerCN = signature.SignerCN
        Me.CreationDate = signature.Date
        Me.Serial = signature.Serial
    End Sub
End Class

<System.Runtime.InteropServices.Guid("2FD30181-06FF-4C3D-87AD-A33719382046"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class SignatureComWrapper
    ''' <summary>
    ''' Stores the caller's list itself, not a copy, so the Item setter writes into that list and
    ''' Count follows any change the owner makes.
    ''' </summary>
    Friend Sub New(ByVal signatures As List(Of Signature))
        Me.signatures = signatures
    End Sub
    Private signatures As List(Of Signature)
    ''' <summary>
    ''' The number of items in the array
    ''' </summary>
    Public Function Count() As Integer
        Return signatures.Count
    End Function
    ''' <summary>
    ''' Index is zero-based as in List(Of T); on get or set, an index below zero or at least Count
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Signature
        Get
            Return Me.signatures.Item(index)
        End Get
        Set(ByVal value As Signature)
            signatures.Item(index) = value
        End Set
    End Property
End Class
''' <summary>
''' Contains information about document statistics
''' </summary>
<System.Runtime.InteropServices.Guid("44737A87-0354-40F5-BFC6-853FC6FBD199"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class DocumentStatistics
    ''' <summary>
    ''' Gets or Sets the type of the Document eg. WaybillExciseStamp = "02" 
    ''' </summary>
    Public Property Type As DocumentType
    ''' <summary>
    ''' Gets or Sets the amount of the respective documents.
    ''' </summary>
    Public Property Count As Integer
    ''' <summary>
    ''' Gets or sets the state of the respective document 
    ''' </summary>
    Public Property State As DocumentState
    ''' <summary>
    ''' Destructures the non-interop DocumentStatistics - Wraps the data in an interop compatible way.
    ''' </summary>
    ''' <param name="stats">The non-interop structure to wrap.</param>
    Friend Sub New(ByVal stats As b2b.DocumentStatistics)
        ' Type and State arrive in the internal encoding and are turned into the COM enums by the
        ' DocumentInfo decode helpers; Count is copied as is.
        Me.Type = DocumentInfo.DecodeDocumentType(stats.Type)
        Me.Count = stats.Count
        Me.State = DocumentInfo.DecodeDocumentState(stats.State)
    End Sub
End Class

<System.Runtime.InteropServices.Guid("DD766762-088F-4D85-89CA-EFF3DC1E5F2C"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class DocumentStatisticsResult
    ''' <summary>
    ''' Gets or sets the number of .deleted files or the next documents not downloaded
    ''' </summary>
    Public Property SourceQuench As Integer
    ''' <summary>
    ''' Contains statistics data for each DocumentType separately
    ''' </summary>
    Public Property Data As DocumentStatistics()
    ''' <summary>
    ''' Wraps each internal entry in order, so three source entries give a three-element Data array
    ''' in the same order.
    ''' </summary>
    Friend Sub New(ByVal stats As b2b.DocumentStatisticsResult)
        Dim values As New List(Of DocumentStatistics)
        ' A Nothing source list yields an empty array rather than Nothing, so COM clients can read
        ' Data without a null check.
        If (Not stats.Data Is Nothing) Then
            For Each stat In stats.Data
                Dim value As New DocumentStatistics(stat)
                values.Add(value)
            Next
        End If
        Me.Data = values.ToArray
        Me.SourceQuench = stats.SourceQuench
    End Sub
End Class

''' <summary>
''' Plain value holder. The public parameterless constructor lets COM clients create it and fill it
''' through the setters.
''' </summary>
<System.Runtime.InteropServices.Guid("045B0E1D-022F-4B7F-A648-908A890043B3"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class IdNamePair
    ''' <summary>
    ''' .net default constructor for Interop purposes
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Values constructor
    ''' </summary>
    Friend Sub New(ByVal id As Integer, ByVal name As String)
        ' Used by internal code to build a filled pair in one step.
        Me.Id = id
        Me.Name = name
    End Sub
    ''' <summary>
    ''' Gets or sets the ID of the corresponding object (sender/receiver)
    ''' </summary>
    Public Property Id As Integer
    ''' <summary>
    ''' Gets or sets the name of the corresponding object (sender/receiver)
    ''' </summary>
    Public Property Name As String
End Class
<System.Runtime.InteropServices.Guid("77A41F0C-4C6C-467B-BF90-27E1D569E23F"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.ComVisible(True)> _
Public Class CodeNamePair
    ''' <summary>
    ''' .net default constructor for Interop purposes
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Values constructor
    ''' </summary>
    Friend Sub New(ByVal code As String, ByVal name As String)
        ' Used by internal code to build a filled pair; COM clients use the parameterless
        ' constructor instead.
        Me.Code = code
        Me.Name = name
    End Sub
    ''' <summary>
    ''' Gets or sets the ID of the corresponding object (sender/receiver)
    ''' </summary>
    Public Property Code As String
    ''' <summary>
    ''' Gets or sets the name of the corresponding object (sender/receiver)
    ''' </summary>
    Public Property Name As String
End Class

<System.Runtime.InteropServices.Guid("69931FD5-1A37-4FAA-B7C4-38DBB3631A07"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
 System.Runtime.InteropServices.ComVisible(True)> _
<XmlRoot(Namespace:="http://www.quatavik.example/b2b/", IsNullable:=False, ElementName:="InvoiceForPayment")> _
<XmlType(Namespace:="http://www.quatavik.example/b2b/")> _
Public Class InvoiceForPayment
   Inherits b2bDocument
   ''' <summary>
   ''' Matches the ElementName in the XmlRoot attribute, so the two must change together.
   ''' </summary>
   Friend Const RootElement As String = "InvoiceForPayment"

   ''' <summary>
   ''' Backing fields for the totals this class adds, while TotalAmount comes from the base
   ''' document. The MarshalAs Currency attributes on these properties make COM see the values as
   ''' CURRENCY, while .NET code keeps Decimal.
   ''' </summary>
   Private mTotalVAT As Decimal
   Private mTotalDiscountAmount As Decimal
   Private mTotalAmountWithoutDiscount As Decimal
   ''' <summary>
   ''' Date-only backing fields. The DateTime setters strip the time part, while the string setters
   ''' store whatever YYYYMMDDToDate returns.
   ''' </summary>
   Private _CreationDate As DateTime
   Private _AgreementDate As DateTime

   ''' <summary>
   ''' Փաստաթղթի ստեղծման օրը
   ''' </summary>
   <XmlIgnore()> _
   Public Property CreationDate As DateTime
      Get
         Return _CreationDate
      End Get
      Set(ByVal value As DateTime)
         ' Drops the time of day, so a value at 14:30 is stored as midnight of the same day.
         _CreationDate = value.Date
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property CreationDateAsStringSpecified As Boolean
      Get
         ' XmlSerializer writes the CreationDate element only when this is True, that is, when a
         ' date other than EmptyDate is set.
         Return _CreationDate <> EmptyDate
      End Get
   End Property

   ''' <summary>
   ''' Only this string form is serialized, because CreationDate is XmlIgnore. Reading and writing
   ''' XML therefore go through FormatYYYYMMDD and YYYYMMDDToDate.
   ''' </summary>
   <XmlElement(ElementName:="CreationDate")> _
   Public Property CreationDateAsString As String
      Get
         Return FormatYYYYMMDD(_CreationDate)
      End Get
      Set(ByVal value As String)
         _CreationDate = YYYYMMDDToDate(value)
      End Set
   End Property

   ''' <summary>
   ''' Պայմանագրի նույնականացման արժեքը
   ''' </summary>
   <XmlElement()> _
   Public Property Agreement As String

   ''' <summary>
   ''' Պայմանագրի նույնականացման արժեքը
   ''' </summary>
   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property AgreementSpecified As Boolean
      Get
         ' An empty or whitespace-only Agreement is left out of the XML, the same as Nothing.
         Return Not String.IsNullOrWhiteSpace(Agreement)
      End Get
   End Property

   <XmlIgnore()> _
   Public Property AgreementDate As DateTime
      Get
         Return _AgreementDate
      End Get
      Set(ByVal value As DateTime)
         ' Strips the time part, as the CreationDate setter does.
         _AgreementDate = value.Date
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property AgreementDateAsStringSpecified As Boolean
      Get
         ' The constructor sets EmptyDate, so a new invoice writes no AgreementDate element until
         ' a date is assigned.
         Return _AgreementDate <> EmptyDate
      End Get
   End Property

   ''' <summary>
   ''' Պայմանագրի Ամսաթիվը
   ''' </summary>
   <XmlElement(ElementName:="AgreementDate")> _
   Public Property AgreementDateAsString As String
      Get
         Return FormatYYYYMMDD(_AgreementDate)
      End Get
      Set(ByVal value As String)
         _AgreementDate = YYYYMMDDToDate(value)
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property CommentSpecified As Boolean
      Get
         ' Reports whether Comment, which reads Supplier.AdditionalData, is non-blank; a Nothing
         ' Supplier makes it throw.
         Return Not String.IsNullOrWhiteSpace(Me.Comment())
      End Get
   End Property

   ''' <summary>
   ''' Մատակարարի տվյալները
   ''' </summary>
   <XmlElement()> _
   Public Property Supplier As WayBillActorInfo
   <XmlElement()> _
   Public Property Buyer As WayBillActorInfo
   ''' <summary>
   ''' Գույքի ԱԱՀ-ի գումարը
   ''' </summary>
   <XmlElement()> _
   Public Property TotalVAT As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mTotalVAT
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mTotalVAT = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property TotalVATSpecified As Boolean
      Get
         ' A zero total is left out of the XML. Reading such XML back leaves the value at the zero
         ' set by the constructor, so zero and a missing element are the same.
         Return Me.TotalVAT <> 0
      End Get
   End Property
   ''' <summary>
   ''' Գույքի մատուցման զեղչը
   ''' </summary>
   <XmlElement()> _
   Public Property TotalDiscountAmount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mTotalDiscountAmount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mTotalDiscountAmount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property TotalDiscountAmountSpecified As Boolean
      Get
         ' Same zero-omission rule as TotalVATSpecified.
         Return Me.TotalDiscountAmount <> 0
      End Get
   End Property
   ''' <summary>
   ''' Գույքի գումարը առանց զեղչի
   ''' </summary>
   <XmlElement()> _
   Public Property TotalAmountWithoutDiscount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mTotalAmountWithoutDiscount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mTotalAmountWithoutDiscount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property TotalAmountWithoutDiscountSpecified As Boolean
      Get
         Return Me.TotalAmountWithoutDiscount <> 0
      End Get
   End Property

   ''' <summary>
   ''' Գույքի աղյուսակը
   ''' </summary>
   <XmlElement("POLine", GetType(POLine)), System.Runtime.InteropServices.ComVisible(False)> _
   Public Property Lines As List(Of POLine)

   ''' <summary>
   ''' Builds an invoice from an XML string whose root is InvoiceForPayment in the b2b namespace;
   ''' malformed or mismatched XML makes Deserialize throw InvalidOperationException. Totals are
   ''' taken from the XML elements as written, because RecalulateTotals is not run here.
   ''' </summary>
   Friend Shared Function Parse(source As String) As InvoiceForPayment
      Dim SerializerObj As New XmlSerializer(GetType(InvoiceForPayment))
      Dim FoundObject As Object = Nothing

      ' Using disposes the reader even when Deserialize throws.
      Using XmlReader As New StringReader(source)
         FoundObject = SerializerObj.Deserialize(XmlReader)
      End Using
      Return DirectCast(FoundObject, InvoiceForPayment)
   End Function

   ''' <summary>
   ''' XmlSerializer also runs this constructor before it fills the properties, so these values
   ''' become the defaults for any element missing from the XML.
   ''' </summary>
   Public Sub New()
      Me.Version = "1.0"
      ' Goes through the CreationDate setter, so only today's date is kept, without the time.
      Me.CreationDate = DateTime.Now()
      Me.Agreement = ""
      Me.AgreementDate = EmptyDate

      ' Supplier, Buyer and Lines start as non-Nothing objects so that Comment, SenderId,
      ' ReceiverId, LinesCom and RecalulateTotals work on a fresh invoice.
      Me.Supplier = New WayBillActorInfo()
      Me.Buyer = New WayBillActorInfo()
      Me.Lines = New List(Of POLine)()
      ' With no lines yet, this sets all four totals to zero.
      RecalulateTotals()
   End Sub

   ''' <summary>
   ''' Rebuilds the four totals as plain sums of the matching line fields. Line values are not
   ''' computed here, so callers set each line's amounts first and call this after any change to the
   ''' lines. For example, lines with Amount 100 and 50 and VAT 20 and 10 give TotalAmount 150 and
   ''' TotalVAT 30.
   ''' </summary>
   Public Sub RecalulateTotals()
      ' Resetting first makes repeated calls give the same result instead of adding onto old
      ' totals.
      Me.TotalAmount = 0
      Me.TotalVAT = 0

      Me.TotalDiscountAmount = 0
      Me.TotalAmountWithoutDiscount = 0

      ' A Nothing Lines leaves all totals at zero.
      If Not Lines Is Nothing Then
         For Each line In Me.Lines
            Me.TotalAmount += line.Amount
            Me.TotalVAT += line.VAT

            Me.TotalDiscountAmount += line.DiscountAmount
            Me.TotalAmountWithoutDiscount += line.AmountWithoutDiscount
         Next
      End If
   End Sub

   ''' <summary>
   ''' Lines is hidden from COM because a generic List cannot be exposed there, so this wrapper is
   ''' how COM clients reach the lines.
   ''' </summary>
   Private mLinesCom As POLinesComWrapper
   Public ReadOnly Property LinesCom() As POLinesComWrapper
      Get
         ' Built on first access and then cached, it keeps the list that Lines held at that
         ' moment. If Lines is Nothing at that point, the wrapper constructor throws
         ' NullReferenceException.
         If mLinesCom Is Nothing Then
            mLinesCom = New POLinesComWrapper(Me.Lines)
         End If
         Return mLinesCom
      End Get
   End Property

   ''' <summary>
   ''' The supplier's AdditionalData serves as the document comment; a Nothing Supplier throws.
   ''' </summary>
   Public Overrides Function Comment() As String
      Return Me.Supplier.AdditionalData
   End Function

   ''' <summary>
   ''' Ստանում է փաստաթղթի առաջնորդի identity արժեքը
   ''' </summary>
   ''' <returns>փաստաթղթի առաջնորդի identity արժեքը</returns>
   Public Overrides Function ReceiverId() As Integer
      Return Me.Buyer.ActorId
   End Function

   ''' <summary>
   ''' Ստանում փաստաթղթի ուղարկողի identity արժեքը
   ''' </summary>
   ''' <returns> փաստաթղթի ուղարկողի identity արժեքը</returns>
   Public Overrides Function SenderId() As Integer
      ' Sender and receiver map to Supplier and Buyer respectively, each through its ActorId.
      Return Me.Supplier.ActorId
   End Function

End Class
''' <summary>
''' One invoice line, written as a POLine element directly under the invoice root with no wrapping
''' list element.
''' </summary>
<System.Runtime.InteropServices.Guid("AAD5035A-DCEF-47E6-AE3B-BC9BA596A536"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.ComVisible(True)> _
<XmlRoot(Namespace:="http://www.quatavik.example/b2b/", IsNullable:=False)> _
<XmlType(Namespace:="http://www.quatavik.example/b2b/")> _
Public Class POLine

   Private mQTY As Decimal
   Private mPrice As Decimal
   Private mDiscount As Decimal
   Private mDiscountPrice As Decimal
   Private mDiscountAmount As Decimal
   Private mAmountWithoutDiscount As Decimal
   Private mAmount As Decimal
   Private mVAT As Decimal

   <XmlElement()> _
   Public Property Name As String

   <XmlElement()> _
   Public Property Code As String

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property CodeSpecified As Boolean
      Get
         ' A blank Code is left out of the XML.
         Return Not String.IsNullOrWhiteSpace(Me.Code)
      End Get
   End Property

   <XmlElement()> _
   Public Property IsService As Boolean

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property IsServiceSpecified As Boolean
      Get
         ' IsService is written only when True, so a False value and a missing element read back
         ' the same.
         Return Me.IsService
      End Get
   End Property

   <XmlElement()> _
   Public Property Unit As String

   <XmlElement()> _
   Public Property QTY As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mQTY
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mQTY = value
      End Set
   End Property

   <XmlElement()> _
   Public Property Price As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mPrice
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mPrice = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property PriceSpecified As Boolean
      Get
         ' The numeric fields from here on follow one rule: a zero value is left out of the XML
         ' and reads back as zero.
         Return Me.Price <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property Discount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mDiscount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mDiscount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property DiscountSpecified As Boolean
      Get
         Return Me.Discount <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property DiscountPrice As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mDiscountPrice
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mDiscountPrice = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property DiscountPriceSpecified As Boolean
      Get
         Return Me.DiscountPrice <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property AmountWithoutDiscount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mAmountWithoutDiscount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mAmountWithoutDiscount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property AmountWithoutDiscountSpecified As Boolean
      Get
         Return Me.AmountWithoutDiscount <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property DiscountAmount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mDiscountAmount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mDiscountAmount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property DiscountAmountSpecified As Boolean
      Get
         Return Me.DiscountAmount <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property Amount As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mAmount
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mAmount = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property AmountSpecified As Boolean
      Get
         Return Me.Amount <> 0
      End Get
   End Property

   <XmlElement()> _
   Public Property VAT As <MarshalAs(UnmanagedType.Currency)> Decimal
      Get
         Return mVAT
      End Get
      Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
         mVAT = value
      End Set
   End Property

   <XmlIgnore(), System.Runtime.InteropServices.ComVisible(False)> _
   Public ReadOnly Property VATSpecified As Boolean
      Get
         Return Me.VAT <> 0
      End Get
   End Property

   Public Sub New()
      ' Empty strings keep Name and Code non-Nothing; Code stays out of the XML while blank.
      Me.Name = ""
      Me.Code = ""
      Me.IsService = False

      ' Assigning Nothing to a Decimal sets it to zero, so every amount starts at zero and stays
      ' out of the XML until it is set.
      Me.mQTY = Nothing
      Me.mPrice = Nothing
      Me.mDiscount = Nothing
      Me.mDiscountPrice = Nothing
      Me.mDiscountAmount = Nothing
      Me.mAmountWithoutDiscount = Nothing
      Me.mAmount = Nothing
      Me.mVAT = Nothing
   End Sub
End Class
<System.Runtime.InteropServices.Guid("933896A8-CD70-4F8F-9E7F-A3EB23FB1901"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
 System.Runtime.InteropServices.ComVisible(True)> _
Public Class POLinesComWrapper
   Friend Sub New(ByVal lines As List(Of POLine))
      ' A Nothing list fails here rather than on a later call.
      If (lines Is Nothing) Then
         Throw New NullReferenceException
      End If
      ' Shares the list with its owner, so Add, Clear, RemoveAt and the Item setter change the
      ' invoice lines directly. The invoice totals do not follow until RecalulateTotals is called.
      Me.lines = lines
   End Sub
   Private lines As List(Of POLine)
   Public Function Count() As Integer
      Return Me.lines.Count
   End Function
   Public Sub Clear()
      Me.lines.Clear()
   End Sub
   Public Sub Add(ByVal line As POLine)
      Me.lines.Add(line)
   End Sub
   Public Sub RemoveAt(ByVal index As Integer)
      ' Later items shift down by one, and an index outside 0 to Count-1 throws
      ' ArgumentOutOfRangeException.
      Me.lines.RemoveAt(index)
   End Sub
   Default Public Property Item(ByVal index As Integer) As POLine
      Get
         ' Zero-based, with the same range rule as RemoveAt on both get and set.
         Return Me.lines(index)
      End Get
      Set(ByVal value As POLine)
         Me.lines(index) = value
      End Set
   End Property
End Class
