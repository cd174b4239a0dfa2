' Defines a reconciliation statement serialized as XML. A ReconciliationStatement holds creation,
' begin and end dates, sender and receiver actors, a currency code and one
' ReconciliationStatementView per side. Each view holds two balances and a list of
' ReconciliationStatementLine entries. XmlSerializer reads and writes these types: the read-only
' ...Specified properties make it leave out dates equal to EmptyDate, blank strings and zero
' amounts, and Parse turns XML text back into a statement. COM clients, which cannot use the
' generic line list, reach it through ReconciliationStatementLinesComWrapper. PayOrderMT103 is a
' separate class that writes its payment fields as MT103 tagged text, transliterating Armenian
' letters and cutting names, addresses and purpose into at most four lines of 35 characters.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
<Guid("7EFC7813-9CB9-4B83-BA8E-ADD202D3A404"), ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRootAttribute(Namespace:="http://www.quatavik.am/b2b/", ElementName:="ReconciliationStatement", IsNullable:=False)> _
<XmlTypeAttribute(Namespace:="http://www.quatavik.am/b2b/")> _
Partial Public Class ReconciliationStatement
    Inherits b2bDocument
    ''' <summary>
    ''' Matches the ElementName given in the XmlRoot attribute on this class.
    ''' </summary>
    Friend Const RootElement As String = "ReconciliationStatement"
    ''' <summary>
    ''' Written by the CreationDate setter, which drops the time of day, and by the
    ''' CreationDateAsString setter through YYYYMMDDToDate.
    ''' </summary>
    Private _CreationDate As DateTime
    ''' <summary>
    ''' Hidden from XML so the date travels only as the CreationDate element produced by
    ''' CreationDateAsString.
    ''' </summary>
    <XmlIgnore()> _
    Public Property CreationDate() As DateTime
        Get
            Return Me._CreationDate
        End Get
        Set(ByVal value As DateTime)
            ' Date drops the time of day, so a value of 14:30 is stored as midnight of the same
            ' day.
            Me._CreationDate = value.Date
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer reads a Boolean named after a member plus Specified as the switch for writing
    ''' that member, so the CreationDate element is written only when the stored date differs from
    ''' EmptyDate; ComVisible(False) keeps this helper out of the COM interface.
    ''' </summary>
    <ComVisible(False)> _
    <XmlIgnore()> _
    Public ReadOnly Property CreationDateAsStringSpecified() As Boolean
        Get
            Return Me._CreationDate <> EmptyDate
        End Get
    End Property
    ''' <summary>
    ''' Serialization form of CreationDate: FormatYYYYMMDD renders the stored date and
    ''' YYYYMMDDToDate parses incoming text straight into the same field.
    ''' </summary>
    <XmlElement(ElementName:="CreationDate")> _
    Public Property CreationDateAsString() As String
        Get
            Return FormatYYYYMMDD(Me._CreationDate)
        End Get
        Set(ByVal value As String)
            Me._CreationDate = YYYYMMDDToDate(value)
        End Set
    End Property

    ''' <summary>
    ''' Sender and Receiver are created by the constructor; Comment, SenderId and ReceiverId
    ''' dereference them, so assigning Nothing makes those overrides throw NullReferenceException.
    ''' </summary>
    Private _Sender As WayBillActorInfo
    <XmlElementAttribute()> _
    Public Property Sender() As WayBillActorInfo
        Get
            Return Me._Sender
        End Get
        Set(ByVal value As WayBillActorInfo)
            Me._Sender = value
        End Set
    End Property
    Private _Receiver As WayBillActorInfo
    <XmlElementAttribute()> _
    Public Property Receiver() As WayBillActorInfo
        Get
            Return Me._Receiver
        End Get
        Set(ByVal value As WayBillActorInfo)
            Me._Receiver = value
        End Set
    End Property

    ''' <summary>
    ''' BeginDate and EndDate follow the CreationDate pattern but start at EmptyDate, so their
    ''' elements are left out until a real date is assigned.
    ''' </summary>
    Private _BeginDate As DateTime
    <XmlIgnore()> _
    Public Property BeginDate() As DateTime
        Get
            Return Me._BeginDate
        End Get
        Set(ByVal value As DateTime)
            Me._BeginDate = value.Date
        End Set
    End Property
    <ComVisible(False)> _
    <XmlIgnore()> _
        Public ReadOnly Property BeginDateAsStringSpecified() As Boolean
        Get
            Return Me._BeginDate <> EmptyDate
        End Get
    End Property
    <XmlElement(ElementName:="BeginDate")> _
    Public Property BeginDateAsString() As String
        Get
            Return FormatYYYYMMDD(Me._BeginDate)
        End Get
        Set(ByVal value As String)
            Me._BeginDate = YYYYMMDDToDate(value)
        End Set
    End Property

    Private _EndDate As DateTime
    <XmlIgnore()> _
    Public Property EndDate() As DateTime
        Get
            Return Me._EndDate
        End Get
        Set(ByVal value As DateTime)
            Me._EndDate = value.Date
        End Set
    End Property
    ''' <summary>
    ''' Same EmptyDate test as BeginDateAsStringSpecified, applied to the end of the period.
    ''' </summary>
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property EndDateAsStringSpecified() As Boolean
        Get
            Return Me._EndDate <> EmptyDate
        End Get
    End Property
    <XmlElement(ElementName:="EndDate")> _
    Public Property EndDateAsString() As String
        Get
            Return FormatYYYYMMDD(Me._EndDate)
        End Get
        Set(ByVal value As String)
            Me._EndDate = YYYYMMDDToDate(value)
        End Set
    End Property
    ''' <summary>
    ''' Not checked here; any string is accepted and written as given.
    ''' </summary>
    Private _CurrencyISO As String
    <XmlElement()> _
    Public Property CurrencyISO() As String
        Get
            Return Me._CurrencyISO
        End Get
        Set(ByVal value As String)
            Me._CurrencyISO = value
        End Set
    End Property
    ''' <summary>
    ''' A blank, empty or Nothing CurrencyISO suppresses the element, and the constructor starts it
    ''' empty, so a new statement writes no CurrencyISO until one is set.
    ''' </summary>
    <ComVisible(False)> _
    <XmlIgnore()> _
        Public ReadOnly Property CurrencyISOSpecified() As Boolean
        Get
            Return Not (String.IsNullOrWhiteSpace(Me.CurrencyISO))
        End Get
    End Property

    ''' <summary>
    ''' Each side's view is a separate object with its own balances and lines; the constructor gives
    ''' both sides an empty view.
    ''' </summary>
    Private _SenderView As ReconciliationStatementView
    <XmlElementAttribute()> _
    Public Property SenderView() As ReconciliationStatementView
        Get
            Return Me._SenderView
        End Get
        Set(ByVal value As ReconciliationStatementView)
            Me._SenderView = value
        End Set
    End Property
    Private _ReceiverView As ReconciliationStatementView
    <XmlElementAttribute()> _
    Public Property ReceiverView() As ReconciliationStatementView
        Get
            Return Me._ReceiverView
        End Get
        Set(ByVal value As ReconciliationStatementView)
            Me._ReceiverView = value
        End Set
    End Property
    ''' <summary>
    ''' Meets the b2bDocument contract by reading AdditionalData from Sender; the statement has no
    ''' comment field of its own.
    ''' </summary>
    Public Overrides Function Comment() As String
        Return Me.Sender.AdditionalData
    End Function
    ''' <summary>
    ''' Both id overrides read ActorId from the current actor objects, so they follow any
    ''' replacement of Sender or Receiver.
    ''' </summary>
    Public Overrides Function ReceiverId() As Integer
        Return Me.Receiver.ActorId
    End Function
    Public Overrides Function SenderId() As Integer
        Return Me.Sender.ActorId
    End Function
    ''' <summary>
    ''' XmlSerializer runs this parameterless constructor before filling properties, so these
    ''' defaults remain for any element absent from the parsed XML; a missing BeginDate, for
    ''' example, stays EmptyDate.
    ''' </summary>
    Public Sub New()
        Me.Version = "1.0"
        ' DateTime.Now passes through the CreationDate setter, so only today's date is kept.
        Me.CreationDate = DateTime.Now
        Me.Sender = New WayBillActorInfo()
        Me.Receiver = New WayBillActorInfo()
        Me.BeginDate = EmptyDate
        Me.EndDate = EmptyDate
        Me.CurrencyISO = ""
        Me.SenderView = New ReconciliationStatementView()
        Me.ReceiverView = New ReconciliationStatementView()
    End Sub
    ''' <summary>
    ''' Deserializes a complete statement held in a string; the root element must be
    ''' ReconciliationStatement in the namespace declared on the class, otherwise XmlSerializer
    ''' throws InvalidOperationException.
    ''' </summary>
    Friend Shared Function Parse(ByVal source As String) As ReconciliationStatement
        Dim xs As New XmlSerializer(GetType(ReconciliationStatement))
        Dim doc As Object = Nothing
        Using reader As New System.IO.StringReader(source)
            doc = xs.Deserialize(reader)
        End Using
        ' Returning the Object relies on an implicit narrowing conversion to
        ' ReconciliationStatement.
        Return doc
    End Function
End Class

''' <summary>
''' One side's view of the period: the balance at the start, the balance at the end and the
''' operations between them.
''' </summary>
<Guid("47D50538-9DD2-4A58-9ACB-A622BEA3EDF3"), ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRootAttribute(Namespace:="http://www.quatavik.am/b2b/", IsNullable:=False)> _
<XmlTypeAttribute(Namespace:="http://www.quatavik.am/b2b/")> _
Public Class ReconciliationStatementView
    ''' <summary>
    ''' Both balances default to zero, and zero is also the value that suppresses their elements, so
    ''' a true zero balance and a missing one look the same in the XML.
    ''' </summary>
    Private mStartingBalance As Decimal
    Private mFinalBalance As Decimal
    ''' <summary>
    ''' MarshalAs(UnmanagedType.Currency) makes COM see the Decimal as a CURRENCY value, a
    ''' fixed-point number with four decimal places.
    ''' </summary>
    <XmlElement()> _
    Public Property StartingBalance() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return Me.mStartingBalance
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            Me.mStartingBalance = value
        End Set
    End Property
    ''' <summary>
    ''' A balance of exactly zero leaves StartingBalance out of the XML; when reading, the missing
    ''' element leaves the constructor's zero in place.
    ''' </summary>
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property StartingBalanceSpecified() As Boolean
        Get
            Return Me.StartingBalance <> 0
        End Get
    End Property
    <XmlElement()> _
    Public Property FinalBalance() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return Me.mFinalBalance
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            Me.mFinalBalance = value
        End Set
    End Property
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property FinalBalanceSpecified() As Boolean
        Get
            Return Me.FinalBalance <> 0
        End Get
    End Property

    Private _Lines As List(Of ReconciliationStatementLine)
    ''' <summary>
    ''' Each line is written as its own ReconciliationStatementLine element directly inside the
    ''' view, with no wrapping list element; it is hidden from COM because generic List types cannot
    ''' be exposed there.
    ''' </summary>
    <XmlElement(ElementName:="ReconciliationStatementLine", Type:=GetType(ReconciliationStatementLine))> _
    <ComVisible(False)> _
    Public Property Lines() As List(Of ReconciliationStatementLine)
        Get
            Return Me._Lines
        End Get
        Set(ByVal value As List(Of ReconciliationStatementLine))
            Me._Lines = value
        End Set
    End Property
    ''' <summary>
    ''' Created on first access and cached, so the wrapper keeps the list Lines held at that moment;
    ''' a list assigned to Lines later is not seen through LinesCom, while edits to the first list
    ''' are shared by both paths.
    ''' </summary>
    Dim _LinesCom As ReconciliationStatementLinesComWrapper
    Public ReadOnly Property LinesCom() As ReconciliationStatementLinesComWrapper
        Get
            ' If Lines is Nothing at first access, the wrapper constructor throws
            ' NullReferenceException.
            If _LinesCom Is Nothing Then _LinesCom = New ReconciliationStatementLinesComWrapper(Me.Lines)
            Return Me._LinesCom
        End Get
    End Property
    ''' <summary>
    ''' Starts with an empty, non-null list so LinesCom has a list to wrap.
    ''' </summary>
    Public Sub New()
        Me.Lines = New List(Of ReconciliationStatementLine)
        Me.mStartingBalance = 0
        Me.mFinalBalance = 0
    End Sub
End Class

''' <summary>
''' One operation in a view: its date, the document it refers to, a free comment and a debit or
''' credit amount; EmptyDate, blank text and zero amounts are each left out of the XML.
''' </summary>
<Guid("6991B46E-21FF-4115-B0B9-B13B1B12F04C"), ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRootAttribute(Namespace:="http://www.quatavik.am/b2b/", IsNullable:=False)> _
<XmlTypeAttribute(Namespace:="http://www.quatavik.am/b2b/")> _
Public Class ReconciliationStatementLine
    ''' <summary>
    ''' The OPDate setter drops the time, and OPDateAsString carries the value in XML through the
    ''' b2bDocument helpers.
    ''' </summary>
    Private _OPDate As DateTime
    <XmlIgnore()> _
    Public Property OPDate() As DateTime
        Get
            Return Me._OPDate
        End Get
        Set(ByVal value As DateTime)
            Me._OPDate = value.Date
        End Set
    End Property
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property OPDateAsStringSpecified() As Boolean
        Get
            ' Reached through b2bDocument because this class does not inherit from it.
            Return Me._OPDate <> b2bDocument.EmptyDate
        End Get
    End Property
    <XmlElement(ElementName:="OPDate")> _
    Public Property OPDateAsString() As String
        Get
            Return b2bDocument.FormatYYYYMMDD(Me._OPDate)
        End Get
        Set(ByVal value As String)
            Me._OPDate = b2bDocument.YYYYMMDDToDate(value)
        End Set
    End Property

    Private _BaseDocument As String
    <XmlElement()> _
    Public Property BaseDocument() As String
        Get
            Return Me._BaseDocument
        End Get
        Set(ByVal value As String)
            Me._BaseDocument = value
        End Set
    End Property
    ''' <summary>
    ''' Text made only of whitespace counts as missing and is not written.
    ''' </summary>
    <ComVisible(False)> _
    <XmlIgnore()> _
    Public ReadOnly Property BaseDocumentSpecified() As Boolean
        Get
            Return Not (String.IsNullOrWhiteSpace(Me.BaseDocument))
        End Get
    End Property

    Private _Comment As String
    <XmlElement()> _
    Public Property Comment() As String
        Get
            Return Me._Comment
        End Get
        Set(ByVal value As String)
            Me._Comment = value
        End Set
    End Property
    ''' <summary>
    ''' Same whitespace rule as BaseDocumentSpecified.
    ''' </summary>
    <ComVisible(False)> _
    <XmlIgnore()> _
    Public ReadOnly Property CommentSpecified() As Boolean
        Get
            Return Not (String.IsNullOrWhiteSpace(Me.Comment))
        End Get
    End Property

    Private mDebit As Decimal
    <XmlElement()> _
    Public Property Debit() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return Me.mDebit
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            Me.mDebit = value
        End Set
    End Property
    ''' <summary>
    ''' Debit and Credit are each left out when zero, so a line with only a debit writes no Credit
    ''' element.
    ''' </summary>
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property DebitSpecified() As Boolean
        Get
            Return Me.Debit <> 0
        End Get
    End Property
    Private mCredit As Decimal
    <XmlElement()> _
    Public Property Credit() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return Me.mCredit
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            Me.mCredit = value
        End Set
    End Property
    <ComVisible(False)> _
     <XmlIgnore()> _
    Public ReadOnly Property CreditSpecified() As Boolean
        Get
            Return Me.Credit <> 0
        End Get
    End Property

    ''' <summary>
    ''' The defaults match the rules for leaving elements out, so a new line serializes as an empty
    ''' element.
    ''' </summary>
    Public Sub New()
        Me.OPDate = b2bDocument.EmptyDate
        Me.BaseDocument = ""
        Me.Comment = ""
        Me.mDebit = 0
        Me.mCredit = 0
    End Sub
End Class

''' <summary>
''' Gives COM clients a count, clear, add, remove and indexed access to a view's line list; every
''' call works directly on the List object the view serializes, with no copy.
''' </summary>
<Guid("F7025718-B207-47BB-82DC-890F4B031FE2"), ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ReconciliationStatementLinesComWrapper
    Private lines As List(Of ReconciliationStatementLine)
    Friend Sub New(ByVal lines As List(Of ReconciliationStatementLine))
        ' Throws on a missing list up front, so later calls never meet a null list.
        If lines Is Nothing Then Throw New NullReferenceException()
        Me.lines = lines
    End Sub
    Public Function Count() As Integer
        Return Me.lines.Count
    End Function
    Public Sub Clear()
        Me.lines.Clear()
    End Sub
    Public Sub Add(ByVal line As ReconciliationStatementLine)
        Me.lines.Add(line)
    End Sub
    ''' <summary>
    ''' Indexes are zero-based; RemoveAt and Item throw ArgumentOutOfRangeException from List when
    ''' the index is negative or not below Count.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer)
        Me.lines.RemoveAt(index)
    End Sub
    Default Public Property Item(ByVal index As Integer) As ReconciliationStatementLine
        Get
            Return Me.lines.Item(index)
        End Get
        Set(ByVal value As ReconciliationStatementLine)
            Me.lines.Item(index) = value
        End Set
    End Property
End Class

''' <summary>
''' Builds an MT103 payment message as text from plain properties. GetString writes the tagged
''' fields in a fixed order. GetString_4_35x and Dist cut free text into short lines, and
''' TranslitArmenian replaces Armenian letters so that the transliterated fields come out in ASCII.
''' </summary>
<Guid("A0695AC0-B53D-4AA9-BE71-2EF889F4DB18"), ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class PayOrderMT103
    ''' <summary>
    ''' MT103 field tags and fixed values: in the generated text, :23B: always carries CRED, :71A:
    ''' always carries SHA and :72: always carries REC/LCC-AM.
    ''' </summary>
    Private Const MT103Head20 As String = ":20:"
    Private Const MT103Head23B As String = ":23B:"
    Private Const MT103Head23BCred As String = "CRED"
    Private Const MT103Head32A As String = ":32A:"
    Private Const MT103Head50K As String = ":50K:"
    Private Const MT103Head57A As String = ":57A:"
    Private Const MT103Head57AMIDLAM22 As String = "MIDLAM22"
    Private Const MT103Head59 As String = ":59:"
    Private Const MT103Head70 As String = ":70:"
    Private Const MT103Head71A As String = ":71A:"
    Private Const MT103Head71ASHA As String = "SHA"
    Private Const MT103Head72 As String = ":72:"
    Private Const MT103Head72RECLCCAM As String = "REC/LCC-AM"
    Private Const MT103HeadSlash As String = "/"
    ''' <summary>
    ''' Maximum characters per line when name, address and payment purpose are wrapped.
    ''' </summary>
    Private Const LenDivideNameAddress As Integer = 35

    Private _Number As String
    'Номер доку
    Public Property Number() As String
        Get
            Return Me._Number
        End Get
        Set(ByVal value As String)
            Me._Number = value

        End Set
    End Property
    ''' <summary>
    ''' Only the two-digit year, month and day of TransDate reach the output.
    ''' </summary>
    Private _TransDate As DateTime
    'Дата
    Public Property TransDate() As DateTime
        Get
            Return Me._TransDate
        End Get
        Set(ByVal value As DateTime)
            Me._TransDate = value
        End Set
    End Property
    ''' <summary>
    ''' Written into :32A: between the date and the amount with no separator, for example USD.
    ''' </summary>
    Private _CurrencyCode As String
    Public Property CurrencyCode() As String
        Get
            Return Me._CurrencyCode
        End Get
        Set(ByVal value As String)
            Me._CurrencyCode = value
        End Set
    End Property
    Private _Amount As Decimal
    'Сумма перевода
    Public Property Amount() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return Me._Amount
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
            Me._Amount = value
        End Set
    End Property
    Private _PaymentAim As String
    'Назначение платежа 
    Public Property PaymentAim() As String
        Get
            Return Me._PaymentAim
        End Get
        Set(ByVal value As String)
            Me._PaymentAim = value
        End Set
    End Property
    ''' <summary>
    ''' Name and address are joined on separate lines and wrapped together; GetString calls Trim on
    ''' each, so setting one to Nothing while the other holds text throws NullReferenceException.
    ''' </summary>
    Private _PayerName As String
    Public Property PayerName() As String
        Get
            Return Me._PayerName
        End Get
        Set(ByVal value As String)
            Me._PayerName = value
        End Set
    End Property
    Private _PayerAddress As String
    Public Property PayerAddress() As String
        Get
            Return Me._PayerAddress
        End Get
        Set(ByVal value As String)
            Me._PayerAddress = value
        End Set
    End Property
    ''' <summary>
    ''' GetString writes this account from its fourth character on, dropping the first three.
    ''' </summary>
    Private _PayerSettlAcc As String
    Public Property PayerSettlAcc() As String
        Get
            Return Me._PayerSettlAcc
        End Get
        Set(ByVal value As String)
            Me._PayerSettlAcc = value
        End Set
    End Property
    Private _ReceiverName As String
    Public Property ReceiverName() As String
        Get
            Return Me._ReceiverName
        End Get
        Set(ByVal value As String)
            Me._ReceiverName = value
        End Set
    End Property
    Private _ReceiverAddress As String
    Public Property ReceiverAddress() As String
        Get
            Return Me._ReceiverAddress
        End Get
        Set(ByVal value As String)
            Me._ReceiverAddress = value
        End Set
    End Property
    Private _ReceiverSettlAcc As String
    Public Property ReceiverSettlAcc() As String
        Get
            Return Me._ReceiverSettlAcc
        End Get
        Set(ByVal value As String)
            Me._ReceiverSettlAcc = value
        End Set
    End Property
    Private _ReceiverBankSWIFTCode As String
    Public Property ReceiverBankSWIFTCode() As String
        Get
            Return Me._ReceiverBankSWIFTCode
        End Get
        Set(ByVal value As String)
            Me._ReceiverBankSWIFTCode = value
        End Set
    End Property

    ''' <summary>
    ''' Every string starts empty rather than Nothing; the Trim calls in GetString and the length
    ''' loop in TranslitArmenian depend on this.
    ''' </summary>
    Public Sub New()
        Me.Number = ""
        Me.CurrencyCode = ""
        Me.Amount = 0
        Me.PaymentAim = ""
        Me.PayerName = ""
        Me.PayerAddress = ""
        Me.PayerSettlAcc = ""
        Me.ReceiverName = ""
        Me.ReceiverAddress = ""
        Me.ReceiverSettlAcc = ""
        Me.ReceiverBankSWIFTCode = ""
    End Sub

    ''' <summary>
    ''' Writes one message per call; with append True it is added after the file's existing content,
    ''' and the line break from ExportToStreamWriter keeps consecutive messages apart. This
    ''' StreamWriter constructor writes UTF-8.
    ''' </summary>
    Public Sub ExportToFile(ByVal fileName As String, Optional ByVal append As Boolean = False)
        Using sW As New System.IO.StreamWriter(fileName, append)
            Me.ExportToStreamWriter(sW)
            sW.Flush()
        End Using
    End Sub
    <ComVisible(False)> _
    Public Sub ExportToStreamWriter(ByVal sW As System.IO.StreamWriter)
        ' WriteLine supplies the final line break that GetString leaves off after the :72: field.
        sW.WriteLine(Me.GetString)
    End Sub

    ''' <summary>
    ''' Fields go out in this order: 20, 23B, 32A, 50K with an optional payer block, 57A, 59 with an
    ''' optional receiver block, an optional 70, then 71A and 72.
    ''' </summary>
    Public Function GetString() As String
        Dim result As New StringBuilder()

        Dim strTransDate As String
        Dim strAmount As String
        With result
            .AppendLine(MT103Head20 + TranslitArmenian(Me.Number))
            .AppendLine(MT103Head23B + MT103Head23BCred)
            ' yyMMdd gives six digits, two each for year, month and day.
            strTransDate = Me.TransDate.ToString("yyMMdd")
            ' The format 0.00 always gives two decimals and no group separators, and replacing the
            ' point gives a comma decimal mark whatever the current culture uses; 1234.5 becomes
            ' 1234,50.
            strAmount = Me.Amount.ToString("0.00").Replace(".", ",")
            ' Example result: :32A:, six date digits, then USD1234,50 on one line.
            .AppendLine(MT103Head32A + strTransDate + Me.CurrencyCode + strAmount)
            ' Mid is one-based, so starting at 4 skips three characters: ABC123456 becomes
            ' /123456, and an account shorter than four characters leaves only the slash.
            .AppendLine(MT103Head50K + MT103HeadSlash + Mid(Me.PayerSettlAcc, 4))

            ' The block is skipped only when name and address are both blank. The trimmed parts
            ' are joined with CrLf so they wrap as separate lines. The result already ends in a
            ' line break, hence Append rather than AppendLine.
            If Not String.IsNullOrWhiteSpace(Me.PayerName + Me.PayerAddress) Then
                .Append(Me.GetString_4_35x(Me.PayerName.Trim & vbCrLf & Me.PayerAddress.Trim))
            End If
            .AppendLine(MT103Head57A + Me.ReceiverBankSWIFTCode)
            .AppendLine(MT103Head59 + MT103HeadSlash + Me.ReceiverSettlAcc)
            If Not String.IsNullOrWhiteSpace(Me.ReceiverName + Me.ReceiverAddress) Then
                .Append(Me.GetString_4_35x(Me.ReceiverName.Trim & vbCrLf & Me.ReceiverAddress.Trim))
            End If


            If Not String.IsNullOrWhiteSpace(Me.PaymentAim) Then
                ' The :70: tag goes before the first wrapped line only, so that line can reach 39
                ' characters: 4 for the tag plus 35 of text.
                .Append(MT103Head70 + Me.GetString_4_35x(Me.PaymentAim.Trim))
            End If
            .AppendLine(MT103Head71A + MT103Head71ASHA)
            ' The last field has no line break after it, so callers of GetString get no trailing
            ' newline.
            .Append(MT103Head72 + MT103HeadSlash + MT103Head72RECLCCAM)
        End With

        Return result.ToString()
    End Function
    ''' <summary>
    ''' Returns up to four lines of at most 35 characters, each ending in a line break.
    ''' Transliteration comes first because one Armenian letter can become two Latin ones, so the
    ''' limit applies to the final text. CR and LF pass through TranslitArmenian unchanged, which
    ''' keeps the split on vbCrLf working.
    ''' </summary>
    Private Function GetString_4_35x(ByVal strIn As String) As String
        Dim nStr As Integer = 0

        strIn = TranslitArmenian(strIn.Trim())
        Dim strAr() As String = Split(strIn, vbCrLf) 'Input Line Array
        Dim strDistAr() As String 'Parts of the line strAr(i)
        Dim nStrIn, nStrDist As Integer
        Dim sB As New StringBuilder() 'StringBuilder for out strings

        ' Example: a 40-character name and a 10-character address give lines of 35, 5 and 10
        ' characters; any lines past the fourth are dropped.
        For nStrIn = 0 To UBound(strAr)
            'Split string by length = 35
            strDistAr = Split(Dist(strAr(nStrIn).TrimEnd, LenDivideNameAddress), vbCrLf)
            'Loop splitted sting
            For nStrDist = 0 To UBound(strDistAr)
                'WriteoutOut string
                If Not String.IsNullOrWhiteSpace(strDistAr(nStrDist).TrimEnd) Then
                    sB.AppendLine(strDistAr(nStrDist).TrimEnd)
                    nStr += 1
                    ' The count covers all input lines together, so a long name can use up all
                    ' four lines and leave the address out.
                    If nStr = 4 Then
                        GetString_4_35x = sB.ToString
                        Exit Function

                    End If

                End If
            Next nStrDist
        Next nStrIn
        ' With no non-blank text, one empty line is returned so the caller still gets a line
        ' break.
        If nStr = 0 Then
            sB.AppendLine("")
        End If
        GetString_4_35x = sB.ToString
    End Function

    ''' <summary>
    ''' Cuts by position, not at word boundaries: chunk i is characters (i-1)*StrLength+1 to
    ''' i*StrLength, trimmed, and each chunk is followed by CrLf; with StrLength 4, ABCDEFGHIJ gives
    ''' ABCD, EFGH and IJ.
    ''' </summary>
    Private Shared Function Dist(ByVal LongString As String, ByVal StrLength As Integer) As String
        Dim StrDist As String = ""                                    ' Output Normalized Text
        Dim i As Integer = 1
        Dim StrInt As String = ""                                     ' Internale String
        ' Make text normalize - save to each line
        LongString = LongString.Trim
        While Len(LongString) > ((i - 1) * StrLength)
            StrInt = Trim(Mid(LongString, (i - 1) * StrLength + 1, StrLength))
            ' A chunk that is blank after trimming ends the loop, so any text after a run of
            ' spaces filling a whole chunk is dropped.
            If String.IsNullOrWhiteSpace(StrInt) Then Exit While
            StrDist += StrInt + vbCrLf
            i += 1
        End While
        ' A non-empty result ends with CrLf, so splitting it leaves a trailing empty element,
        ' which GetString_4_35x skips as blank.
        Return StrDist
    End Function

    ''' <summary>
    ''' Converts text one character at a time: listed Armenian code points and punctuation map to
    ''' Latin strings, other characters at 128 or above become a space, and lower characters pass
    ''' through unchanged.
    ''' </summary>
    Private Shared Function TranslitArmenian(ByVal source As String) As String
        Dim str As New StringBuilder
        Dim ch As Char
        Dim AsciiChar As String = Nothing ' Ascii characters
        For i As Integer = 0 To source.Length - 1
            ch = source(i)
            Dim done As Boolean = False
            ' The letter at 1352 depends on its neighbours. Followed by 1362 or 1410 it becomes U;
            ' that next character then maps to an empty string, so the pair yields a single U.
            ' Otherwise, at the start of the text or after a space, it becomes VO. Anywhere else
            ' it falls through to the table's O.
            If ch = ChrW(1352) Then 'Ո
                If i < source.Length - 1 Then
                    'if the current (Ո) is followed by Ւ or ւ, output as an U
                    If source(i + 1) = ChrW(1362) OrElse source(i + 1) = ChrW(1410) Then 'Ւ,ւ
                        AsciiChar = "U"
                        done = True
                    End If
                End If
                ' OrElse stops at i = 0, so source(i - 1) is never read before the start of the
                ' string.
                If Not done AndAlso (i = 0 OrElse source(i - 1) = " "c) Then
                    AsciiChar = "VO"
                    done = True
                End If
                'Needs to be handled in the first position OR if preceded by a space
            End If
            ' Same rules for the letter at 1400, producing u, vo or o.
            If ch = ChrW(1400) Then 'ո
                If i < source.Length - 1 Then
                    'if the current (ո) is followed by Ւ or ւ, output as an u
                    If source(i + 1) = ChrW(1362) OrElse source(i + 1) = ChrW(1410) Then 'Ւ,ւ
                        AsciiChar = "u"
                        done = True
                    End If
                End If
                If Not done AndAlso (i = 0 OrElse source(i - 1) = " "c) Then
                    AsciiChar = "vo"
                    done = True
                End If
                'Needs to be handled in the first position OR if preceded by a space
            End If
            ' Every branch sets AsciiChar, so no value carries over from the previous character.
            If Not done Then
                Select Case ch
                    Case ChrW(1329) : AsciiChar = "A"
                    Case ChrW(1330) : AsciiChar = "B"
                    Case ChrW(1331) : AsciiChar = "G"
                    Case ChrW(1332) : AsciiChar = "D"
                    Case ChrW(1333) : AsciiChar = "E"
                    Case ChrW(1334) : AsciiChar = "Z"
                    Case ChrW(1335) : AsciiChar = "E'"
                    Case ChrW(1336) : AsciiChar = "Y'"
                    Case ChrW(1337) : AsciiChar = "T'"
                    Case ChrW(1338) : AsciiChar = "ZH"
                    Case ChrW(1339) : AsciiChar = "I"
                    Case ChrW(1340) : AsciiChar = "L"
                    Case ChrW(1341) : AsciiChar = "X"
                    Case ChrW(1342) : AsciiChar = "C'"
                    Case ChrW(1343) : AsciiChar = "K"
                    Case ChrW(1344) : AsciiChar = "H"
                    Case ChrW(1345) : AsciiChar = "DZ"
                    Case ChrW(1346) : AsciiChar = "GH"
                    Case ChrW(1347) : AsciiChar = "CH"
                    Case ChrW(1348) : AsciiChar = "M"
                    Case ChrW(1349) : AsciiChar = "Y"
                    Case ChrW(1350) : AsciiChar = "N"
                    Case ChrW(1351) : AsciiChar = "SH"
                    Case ChrW(1352) : AsciiChar = "O"
                    Case ChrW(1353) : AsciiChar = "CH"
                    Case ChrW(1354) : AsciiChar = "P"
                    Case ChrW(1355) : AsciiChar = "J"
                    Case ChrW(1356) : AsciiChar = "RR"
                    Case ChrW(1357) : AsciiChar = "S"
                    Case ChrW(1358) : AsciiChar = "V"
                    Case ChrW(1359) : AsciiChar = "T"
                    Case ChrW(1360) : AsciiChar = "R"
                    Case ChrW(1361) : AsciiChar = "C"
                    ' Codes 1362 and 1410 map to an empty string whether they stand alone or
                    ' follow 1352 or 1400, where the U or u is already written.
                    Case ChrW(1362) : AsciiChar = ""
                    Case ChrW(1363) : AsciiChar = "P'"
                    Case ChrW(1364) : AsciiChar = "Q"
                    Case ChrW(1365) : AsciiChar = "O"
                    Case ChrW(1366) : AsciiChar = "F"
                    Case ChrW(1377) : AsciiChar = "a"
                    Case ChrW(1378) : AsciiChar = "b"
                    Case ChrW(1379) : AsciiChar = "g"
                    Case ChrW(1380) : AsciiChar = "d"
                    Case ChrW(1381) : AsciiChar = "e"
                    Case ChrW(1382) : AsciiChar = "z"
                    Case ChrW(1383) : AsciiChar = "e'"
                    Case ChrW(1384) : AsciiChar = "y'"
                    Case ChrW(1385) : AsciiChar = "t'"
                    Case ChrW(1386) : AsciiChar = "zh"
                    Case ChrW(1387) : AsciiChar = "i"
                    Case ChrW(1388) : AsciiChar = "l"
                    Case ChrW(1389) : AsciiChar = "x"
                    Case ChrW(1390) : AsciiChar = "c'"
                    Case ChrW(1391) : AsciiChar = "k"
                    Case ChrW(1392) : AsciiChar = "h"
                    Case ChrW(1393) : AsciiChar = "dz"
                    Case ChrW(1394) : AsciiChar = "gh"
                    Case ChrW(1395) : AsciiChar = "ch"
                    Case ChrW(1396) : AsciiChar = "m"
                    Case ChrW(1397) : AsciiChar = "y"
                    Case ChrW(1398) : AsciiChar = "n"
                    Case ChrW(1399) : AsciiChar = "sh"
                    Case ChrW(1400) : AsciiChar = "o"
                    Case ChrW(1401) : AsciiChar = "ch"
                    Case ChrW(1402) : AsciiChar = "p"
                    Case ChrW(1403) : AsciiChar = "j"
                    Case ChrW(1404) : AsciiChar = "rr"
                    Case ChrW(1405) : AsciiChar = "s"
                    Case ChrW(1406) : AsciiChar = "v"
                    Case ChrW(1407) : AsciiChar = "t"
                    Case ChrW(1408) : AsciiChar = "r"
                    Case ChrW(1409) : AsciiChar = "c"
                    Case ChrW(1410) : AsciiChar = ""
                    Case ChrW(1411) : AsciiChar = "p'"
                    Case ChrW(1412) : AsciiChar = "q"
                    Case ChrW(1413) : AsciiChar = "o"
                    Case ChrW(1414) : AsciiChar = "f"
                    ' A single code point can yield two letters, as here.
                    Case ChrW(1415) : AsciiChar = "ev"

                    Case "՝"c : AsciiChar = "'"  ' Armenian comma
                    Case "՛"c : AsciiChar = "'"  ' Not an apostrophe. An emphasis marker.


                    Case "՞"c : AsciiChar = "?"  ' Question mark
                    Case "։"c : AsciiChar = ":"

                    ' Code 8220 and „ both become a plain double quote.
                    Case ChrW(8220) : AsciiChar = """"
                    Case "„"c : AsciiChar = """"

                    ' Any other character whose Unicode code is 128 or more becomes a space, so
                    ' unlisted non-ASCII letters stay as blanks inside the 35-character lines.
                    Case Else
                        'in case we didn't handle it
                        If AscW(ch) >= 128 Then
                            ' If it's a character beyond ASCII- 128, replace it with a space
                            AsciiChar = " "
                        Else
                            ' Otherwise, just put the character through from the string
                            AsciiChar = ch
                        End If
                End Select
            End If
            ' Output length can differ from input: two-letter mappings lengthen it and empty
            ' mappings shorten it.
            str.Append(AsciiChar)
        Next
        Return str.ToString
    End Function
End Class
