Imports System.ServiceModel
Imports System.Runtime.Serialization

Imports QuataVik.Core.Exchange

Imports QuataVik.Core.BusinessObjectsServerBase

Namespace Exchange

    ''' <summary>
    ''' Exchange record for a posting template: a code, a caption and the debit and credit rows
    ''' copied into a PatternDefinition.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Pattern
        Inherits ExchangeBase

        ''' <summary>
        ''' Runs only when built in code. After deserialization, omitted members, including Rows,
        ''' are Nothing.
        ''' </summary>
        Public Sub New()
            ' Code and Name start as empty strings so a Pattern built in code never hands Nothing
            ' to validation or to the PatternDefinition. A deserialized instance skips this
            ' constructor and takes whatever the incoming document supplies.
            Code = ""
            Name = ""
        End Sub

        Private _Code As String
        ''' <summary>
        ''' IsRequired True makes DataContractSerializer reject input with no Code element. Order 0
        ''' makes Code the first element of the record.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(8, True)>
        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(ByVal value As String)
                _Code = value
            End Set
        End Property

        Private _Name As String
        ''' <summary>
        ''' Name is also required and comes second (Order 1). Import copies it into Caption, not
        ''' into a member called Name.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True)>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Backing list for Rows. It stays Nothing unless a caller assigns a list or the incoming
        ''' document contains a Rows element.
        ''' </summary>
        Private _Rows As List(Of PatternRow)
        ''' <summary>
        ''' EmitDefaultValue False leaves Rows out of serialized output while it is Nothing.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2, EmitDefaultValue:=False)>
        Public Property Rows As List(Of PatternRow)
            Get
                Return _Rows
            End Get
            Set(ByVal value As List(Of PatternRow))
                _Rows = value
            End Set
        End Property

        ''' <summary>
        ''' Import validates the attributes first, then builds one PatternDefinition, copies Code,
        ''' Name and every row into it, and finally stores it once. Nothing reaches Store until all
        ''' rows are attached.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            ' Validation runs before the DirectCast and before any engine object exists. A record
            ' it rejects never creates a PatternDefinition.
            DoAttributeValidations()

            ' DirectCast requires BOS to be a BusinessObjectsServer or a type derived from it. Any
            ' other server object throws InvalidCastException here, before anything is stored.
            Dim Pattern As New PatternDefinition(DirectCast(BOS, BusinessObjectsServer))

            ' Exchange names map to engine names: Code to Code and Name to Caption. In rows,
            ' Account maps to SyntAccountCode, Partner to PartCode and Curr to CurrCode.
            Pattern.Code = Code
            Pattern.Caption = Name
            ' Without rows, the template is stored with its code and caption only.
            If Rows IsNot Nothing Then
                ' Rows are added in list order, one engine row per incoming row.
                For Each Row As PatternRow In Rows
                    ' A new engine row is made for every incoming row, so duplicate rows are not
                    ' merged. Two identical incoming rows give two identical engine rows.
                    Dim ePatternRow As New EntriesEngine.PatternRow
                    ' Values are copied exactly as they arrive, so a member missing from a
                    ' deserialized row passes Nothing to the engine field. A row built in code
                    ' passes an empty string instead.
                    ePatternRow.SyntAccountCodeDb = Row.AccountDb
                    ePatternRow.PartCodeDb = Row.PartnerDb
                    ePatternRow.CurrCodeDb = Row.CurrDb
                    ePatternRow.Analytic1CodeDb = Row.Analytic1Db
                    ePatternRow.Analytic2CodeDb = Row.Analytic2Db
                    ' The credit side uses the same mapping as the debit side, though currency is
                    ' assigned last here and third on the debit side. Each field is set by name,
                    ' so assignment order does not tie to serialization Order.
                    ePatternRow.SyntAccountCodeCr = Row.AccountCr
                    ePatternRow.PartCodeCr = Row.PartnerCr
                    ePatternRow.Analytic1CodeCr = Row.Analytic1Cr
                    ePatternRow.Analytic2CodeCr = Row.Analytic2Cr
                    ePatternRow.CurrCodeCr = Row.CurrCr
                    ' Amount and AmountNCC stay text here; nothing in this method parses them as
                    ' numbers.
                    ePatternRow.SummCurr = Row.Amount
                    ' The field names cross over: Amount feeds SummCurr and AmountNCC feeds
                    ' SummNCC. For example, Amount "100" with AmountNCC "48000" gives SummCurr
                    ' "100" and SummNCC "48000".
                    ePatternRow.SummNCC = Row.AmountNCC
                    ' Comment is copied unchanged. Like the amounts, it is validated with argument
                    ' 255 rather than the 50 used for the code fields.
                    ePatternRow.Comment = Row.Comment


                    ' Engine rows are appended to the definition's Rows collection in the same
                    ' sequence as the incoming list.
                    Pattern.Rows.Add(ePatternRow)
                Next
            End If

            ' Store is called exactly once, with Nothing, after the loop. A Rows value of Nothing
            ' and an empty list both reach this call with no rows attached.
            Pattern.Store(Nothing)
        End Sub

        ''' <summary>
        ''' Nested row type with no Import of its own; only Pattern.Import reads it. Each side
        ''' carries account, partner, two analytic codes and a currency.
        ''' </summary>
        <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
        Public Class PatternRow

            ''' <summary>
            ''' Empty strings apply only to rows created in code. Deserialized rows leave missing
            ''' members Nothing.
            ''' </summary>
            Public Sub New()
                ' These thirteen assignments cover every row member, so a row built in code and
                ' imported unchanged sends empty strings, not Nothing, into each engine field.
                AccountDb = ""
                PartnerDb = ""
                Analytic1Db = ""
                Analytic2Db = ""
                CurrDb = ""
                AccountCr = ""
                PartnerCr = ""
                Analytic1Cr = ""
                Analytic2Cr = ""
                CurrCr = ""
                ' AmountNCC is set before Amount, following their serialization Order of 10 and
                ' 11.
                AmountNCC = ""
                Amount = ""
                Comment = ""
            End Sub

            ''' <summary>
            ''' Every row member has IsRequired False, so a row element may omit any of them without
            ''' a deserialization error. The omitted property then stays Nothing.
            ''' </summary>
            Private _AccountDb As String
            ''' <summary>
            ''' The Order values fix the element sequence written and read by
            ''' DataContractSerializer, which places CurrDb after the analytic codes. Renumbering
            ''' breaks existing documents.
            ''' </summary>
            <DataMember(IsRequired:=False, Order:=0)>
            <StringValidator(50, False)>
            Public Property AccountDb As String
                Get
                    Return _AccountDb
                End Get
                Set(ByVal value As String)
                    _AccountDb = value
                End Set
            End Property

            ''' <summary>
            ''' PartnerDb holds debit Order 1, directly after the debit account.
            ''' </summary>
            Private _PartnerDb As String
            <DataMember(IsRequired:=False, Order:=1)>
            <StringValidator(50, False)>
            Public Property PartnerDb As String
                Get
                    Return _PartnerDb
                End Get
                Set(ByVal value As String)
                    _PartnerDb = value
                End Set
            End Property

            Private _Analytic1Db As String
            <DataMember(IsRequired:=False, Order:=2)>
            <StringValidator(50, False)>
            Public Property Analytic1Db As String
                Get
                    Return _Analytic1Db
                End Get
                Set(ByVal value As String)
                    _Analytic1Db = value
                End Set
            End Property

            Private _Analytic2Db As String
            <DataMember(IsRequired:=False, Order:=3)>
            <StringValidator(50, False)>
            Public Property Analytic2Db As String
                Get
                    Return _Analytic2Db
                End Get
                Set(ByVal value As String)
                    _Analytic2Db = value
                End Set
            End Property

            Private _CurrDb As String
            <DataMember(IsRequired:=False, Order:=4)>
            <StringValidator(50, False)>
            Public Property CurrDb As String
                Get
                    Return _CurrDb
                End Get
                Set(ByVal value As String)
                    _CurrDb = value
                End Set
            End Property

            ''' <summary>
            ''' The credit members repeat the debit layout shifted by five: AccountCr 5, PartnerCr
            ''' 6, Analytic1Cr 7, Analytic2Cr 8 and CurrCr 9.
            ''' </summary>
            Private _AccountCr As String
            <DataMember(IsRequired:=False, Order:=5)>
            <StringValidator(50, False)>
            Public Property AccountCr As String
                Get
                    Return _AccountCr
                End Get
                Set(ByVal value As String)
                    _AccountCr = value
                End Set
            End Property

            Private _PartnerCr As String
            <DataMember(IsRequired:=False, Order:=6)>
            <StringValidator(50, False)>
            Public Property PartnerCr As String
                Get
                    Return _PartnerCr
                End Get
                Set(ByVal value As String)
                    _PartnerCr = value
                End Set
            End Property

            Private _Analytic1Cr As String
            <DataMember(IsRequired:=False, Order:=7)>
            <StringValidator(50, False)>
            Public Property Analytic1Cr As String
                Get
                    Return _Analytic1Cr
                End Get
                Set(ByVal value As String)
                    _Analytic1Cr = value
                End Set
            End Property

            Private _Analytic2Cr As String
            <DataMember(IsRequired:=False, Order:=8)>
            <StringValidator(50, False)>
            Public Property Analytic2Cr As String
                Get
                    Return _Analytic2Cr
                End Get
                Set(ByVal value As String)
                    _Analytic2Cr = value
                End Set
            End Property

            Private _CurrCr As String
            <DataMember(IsRequired:=False, Order:=9)>
            <StringValidator(50, False)>
            Public Property CurrCr As String
                Get
                    Return _CurrCr
                End Get
                Set(ByVal value As String)
                    _CurrCr = value
                End Set
            End Property

            ''' <summary>
            ''' AmountNCC is serialized before Amount even though Import assigns Amount first. The
            ''' element order and the assignment order are independent.
            ''' </summary>
            Private _AmountNCC As String
            <DataMember(IsRequired:=False, Order:=10)>
            <StringValidator(255, False)>
            Public Property AmountNCC As String
                Get
                    Return _AmountNCC
                End Get
                Set(ByVal value As String)
                    _AmountNCC = value
                End Set
            End Property

            ''' <summary>
            ''' Amount ends up in the engine's SummCurr field. It shares validator argument 255 with
            ''' AmountNCC and Comment.
            ''' </summary>
            Private _Amount As String
            <DataMember(IsRequired:=False, Order:=11)>
            <StringValidator(255, False)>
            Public Property Amount As String
                Get
                    Return _Amount
                End Get
                Set(ByVal value As String)
                    _Amount = value
                End Set
            End Property

            ''' <summary>
            ''' Comment has the highest Order, 12, so it is the last element written for each row.
            ''' </summary>
            Private _Comment As String
            <DataMember(IsRequired:=False, Order:=12)>
            <StringValidator(255, False)>
            Public Property Comment As String
                Get
                    Return _Comment
                End Get
                Set(ByVal value As String)
                    _Comment = value
                End Set
            End Property
        End Class
    End Class
End Namespace
