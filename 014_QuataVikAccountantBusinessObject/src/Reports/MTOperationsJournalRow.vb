Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Reports


    ''' <summary>
    ''' One journal line. String properties start as empty strings, and Decimal properties start at
    ''' zero. A row that is only partly filled therefore returns no Nothing from those fields unless
    ''' a caller assigns it.
    ''' </summary>
    Public Class MTOperationsJournalRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' Passes the schema straight to ExtendableRow and does nothing else, so every journal
        ''' field below starts from its own field initializer rather than from anything in the
        ''' schema. The class keeps no reference to the schema itself, so whatever the base does
        ''' with it is the only link between a row and its schema.
        ''' </summary>
        Public Sub New(schema As ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        ''' <summary>
        ''' Brackets escape the Date keyword, but callers can still write row.Date. As a plain
        ''' DateTime, an unset value reads as DateTime.MinValue rather than as missing.
        ''' </summary>
        Public Property [Date]() As DateTime
            Get
                Return _Date
            End Get
            Set(ByVal value As DateTime)
                ' The value is stored exactly as given, time of day included. Nothing here
                ' truncates it to midnight or checks its range, so two rows on the same day but at
                ' different times hold different Date values.
                _Date = value
            End Set
        End Property
        Private _Date As DateTime

        Public Property DocNum() As String
            Get
                Return _DocNum
            End Get
            Set(ByVal value As String)
                ' There is no trimming, length check or uniqueness test, so two rows may carry the
                ' same document number. Because Matched looks only at Base, a duplicate DocNum
                ' never makes rows match or clash.
                _DocNum = value
            End Set
        End Property
        Private _DocNum As String = ""

        ''' <summary>
        ''' Base is the only field that Matched compares. It stays Guid.Empty until it is assigned.
        ''' </summary>
        Public Property Base() As Guid
            Get
                Return _Base
            End Get
            Set(ByVal value As Guid)
                ' Reassigning Base changes which key Matched accepts from then on. A row set to
                ' Guid A and later to Guid B stops matching A and starts matching B, so Base
                ' should not change while callers still look the row up by the old key.
                _Base = value
            End Set
        End Property
        Private _Base As Guid

        Public Property OpType() As String
            Get
                Return _OpType
            End Get
            Set(ByVal value As String)
                ' OpType and OperationCaption are stored apart. Setting OpType leaves
                ' OperationCaption at "" until it is set too.
                _OpType = value
            End Set
        End Property
        Private _OpType As String = ""

        Public Property OperationCaption() As String
            Get
                Return _OperationCaption
            End Get
            Set(ByVal value As String)
                _OperationCaption = value
            End Set
        End Property
        Private _OperationCaption As String = ""

        ''' <summary>
        ''' Booleans such as DbCr and VAT default to False, so an unset row cannot be told apart
        ''' from one explicitly set to False.
        ''' </summary>
        Public Property DbCr() As Boolean
            Get
                Return _DbCr
            End Get
            Set(ByVal value As Boolean)
                ' The setter only stores the flag. No Db or Cr amount below is moved, cleared or
                ' checked when DbCr changes.
                _DbCr = value
            End Set
        End Property
        Private _DbCr As Boolean

        Public Property InputOutput() As String
            Get
                Return _InputOutput
            End Get
            Set(ByVal value As String)
                _InputOutput = value
            End Set
        End Property
        Private _InputOutput As String = ""

        Public Property Storage() As String
            Get
                Return _Storage
            End Get
            Set(ByVal value As String)
                ' Storage and StorageCaption are filled independently. Nothing here derives the
                ' caption from the code, so after setting Storage alone StorageCaption is still ""
                ' and the two can disagree. The same holds for the MTCode, CorrObjectCode,
                ' PartyPartCode and Group pairs with their captions.
                _Storage = value
            End Set
        End Property
        Private _Storage As String = ""

        Public Property StorageCaption() As String
            Get
                Return _StorageCaption
            End Get
            Set(ByVal value As String)
                _StorageCaption = value
            End Set
        End Property
        Private _StorageCaption As String = ""

        ''' <summary>
        ''' Integer ids here, PartIDCorrObject and PartyPartID default to 0 when the row is not
        ''' filled.
        ''' </summary>
        Public Property MTID() As Integer
            Get
                Return _MTID
            End Get
            Set(ByVal value As Integer)
                ' Any Integer is accepted, negative values included. Since 0 is both the unset
                ' value and a legal assignment, MTID alone does not show whether the row was
                ' filled.
                _MTID = value
            End Set
        End Property
        Private _MTID As Integer

        Public Property MTCode() As String
            Get
                Return _MTCode
            End Get
            Set(ByVal value As String)
                _MTCode = value
            End Set
        End Property
        Private _MTCode As String = ""

        Public Property Caption() As String
            Get
                Return _Caption
            End Get
            Set(ByVal value As String)
                ' Caption, MTCodeCaption and FullCaption are three independent strings.
                ' FullCaption is not built from Caption or MTCode here, so each must be set on its
                ' own.
                _Caption = value
            End Set
        End Property
        Private _Caption As String = ""

        Public Property MTCodeCaption() As String
            Get
                Return _MTCodeCaption
            End Get
            Set(ByVal value As String)
                _MTCodeCaption = value
            End Set
        End Property
        Private _MTCodeCaption As String = ""

        Public Property Unit() As String
            Get
                Return _Unit
            End Get
            Set(ByVal value As String)
                ' Unit and UnitBrief are separate strings, and setting one does not fill or
                ' shorten the other.
                _Unit = value
            End Set
        End Property
        Private _Unit As String = ""

        Public Property UnitBrief() As String
            Get
                Return _UnitBrief
            End Get
            Set(ByVal value As String)
                _UnitBrief = value
            End Set
        End Property
        Private _UnitBrief As String = ""

        Public Property MTAccCode() As String
            Get
                Return _MTAccCode
            End Get
            Set(ByVal value As String)
                ' MTAccCode and CPACode take any text, with no format check.
                _MTAccCode = value
            End Set
        End Property
        Private _MTAccCode As String = ""
        Public Property CPACode() As String
            Get
                Return _CPACode
            End Get
            Set(ByVal value As String)
                _CPACode = value
            End Set
        End Property
        Private _CPACode As String = ""
        Public Property BarCode() As String
            Get
                Return _BarCode
            End Get
            Set(ByVal value As String)
                ' The value is kept as a String, so leading zeros in a code such as 00123 survive,
                ' which an Integer field would drop.
                _BarCode = value
            End Set
        End Property
        Private _BarCode As String = ""

        Public Property VAT() As Boolean
            Get
                Return _VAT
            End Get
            Set(ByVal value As Boolean)
                ' Setting VAT does not touch CostVATSumm, CostVATPrice, SaleVATPrice, SaleVATSumm
                ' or the VATSumma columns. A row can therefore hold VAT = False together with a
                ' nonzero VAT amount.
                _VAT = value
            End Set
        End Property
        Private _VAT As Boolean

        Public Property FullCaption() As String
            Get
                Return _FullCaption
            End Get
            Set(ByVal value As String)
                _FullCaption = value
            End Set
        End Property
        Private _FullCaption As String = ""
        Public Property PartIDCorrObject() As Integer
            Get
                Return _PartIDCorrObject
            End Get
            Set(ByVal value As Integer)
                ' This id is not linked to CorrObjectCode or OtherCorrObject, and assigning it
                ' leaves both strings as they were.
                _PartIDCorrObject = value
            End Set
        End Property
        Private _PartIDCorrObject As Integer
        Public Property OtherCorrObject() As String
            Get
                Return _OtherCorrObject
            End Get
            Set(ByVal value As String)
                _OtherCorrObject = value
            End Set
        End Property
        Private _OtherCorrObject As String = ""

        Public Property CorrObjectCode() As String
            Get
                Return _CorrObjectCode
            End Get
            Set(ByVal value As String)
                _CorrObjectCode = value
            End Set
        End Property
        Private _CorrObjectCode As String = ""

        Public Property CorrObjectCaption() As String
            Get
                Return _CorrObjectCaption
            End Get
            Set(ByVal value As String)
                _CorrObjectCaption = value
            End Set
        End Property
        Private _CorrObjectCaption As String = ""
        Public Property AnGroup1() As String
            Get
                Return _AnGroup1
            End Get
            Set(ByVal value As String)
                ' AnGroup1 and AnGroup2 are free strings with no tie to Group or GroupCaption. The
                ' setter keeps whatever text it receives.
                _AnGroup1 = value
            End Set
        End Property
        Private _AnGroup1 As String = ""
        Public Property AnGroup2() As String
            Get
                Return _AnGroup2
            End Get
            Set(ByVal value As String)
                _AnGroup2 = value
            End Set
        End Property
        Private _AnGroup2 As String = ""

        Public Property Cost() As Decimal
            Get
                Return _Cost
            End Get
            Set(ByVal value As Decimal)
                _Cost = value
            End Set
        End Property
        ''' <summary>
        ''' The explicit = 0 matches Decimal's default. Decimal holds base-10 values exactly, so
        ''' adding 0.1 and 0.2 across rows gives 0.3 with no binary rounding drift, which matters
        ''' when totals are summed over many rows.
        ''' </summary>
        Private _Cost As Decimal = 0

        Public Property Quantity() As Decimal
            Get
                Return _Quantity
            End Get
            Set(ByVal value As Decimal)
                _Quantity = value
            End Set
        End Property
        Private _Quantity As Decimal = 0

        Public Property CostSumm() As Decimal
            Get
                Return _CostSumm
            End Get
            Set(ByVal value As Decimal)
                ' CostSumm is stored, not computed. With Cost = 10 and Quantity = 3 it still reads
                ' 0 until a caller assigns 30, and later edits to Cost or Quantity do not update
                ' it.
                _CostSumm = value
            End Set
        End Property
        Private _CostSumm As Decimal = 0

        Public Property CostVATSumm() As Decimal
            Get
                Return _CostVATSumm
            End Get
            Set(ByVal value As Decimal)
                ' CostVATSumm is stored apart from CostSumm, and nothing adds the two together. A
                ' gross figure such as CostSumm 100 plus CostVATSumm 20 = 120 has to be worked out
                ' by the reader.
                _CostVATSumm = value
            End Set
        End Property
        Private _CostVATSumm As Decimal = 0
        Public Property CostVATPrice() As Decimal
            Get
                Return _CostVATPrice
            End Get
            Set(ByVal value As Decimal)
                _CostVATPrice = value
            End Set
        End Property
        Private _CostVATPrice As Decimal = 0
        Public Property CurrCode() As String
            Get
                Return _CurrCode
            End Get
            Set(ByVal value As String)
                _CurrCode = value
            End Set
        End Property
        Private _CurrCode As String = ""
        Public Property CurrCost() As Decimal
            Get
                Return _CurrCost
            End Get
            Set(ByVal value As Decimal)
                ' CurrCost is kept alongside Cost with no conversion between them. Changing
                ' CurrCode leaves both amounts as assigned.
                _CurrCost = value
            End Set
        End Property
        Private _CurrCost As Decimal = 0

        Public Property SalePrice() As Decimal
            Get
                Return _SalePrice
            End Get
            Set(ByVal value As Decimal)
                _SalePrice = value
            End Set
        End Property
        Private _SalePrice As Decimal = 0

        Public Property SaleSumm() As Decimal
            Get
                Return _SaleSumm
            End Get
            Set(ByVal value As Decimal)
                ' Like CostSumm, SaleSumm is not derived from SalePrice and Quantity. Each sale
                ' amount holds only the last value set.
                _SaleSumm = value
            End Set
        End Property
        Private _SaleSumm As Decimal = 0
        Public Property SaleVATPrice() As Decimal
            Get
                Return _SaleVATPrice
            End Get
            Set(ByVal value As Decimal)
                _SaleVATPrice = value
            End Set
        End Property
        Private _SaleVATPrice As Decimal = 0
        Public Property SaleVATSumm() As Decimal
            Get
                Return _SaleVATSumm
            End Get
            Set(ByVal value As Decimal)
                _SaleVATSumm = value
            End Set
        End Property
        Private _SaleVATSumm As Decimal = 0

        Public Property SalePriceCurr() As Decimal
            Get
                Return _SalePriceCurr
            End Get
            Set(ByVal value As Decimal)
                ' The currency sale figures do not follow SalePrice or SaleSumm. Updating those
                ' leaves SalePriceCurr and SaleSummCurr unchanged.
                _SalePriceCurr = value
            End Set
        End Property
        Private _SalePriceCurr As Decimal = 0
        Public Property SaleSummCurr() As Decimal
            Get
                Return _SaleSummCurr
            End Get
            Set(ByVal value As Decimal)
                _SaleSummCurr = value
            End Set
        End Property
        Private _SaleSummCurr As Decimal = 0

        Public Property Comment() As String
            Get
                Return _Comment
            End Get
            Set(ByVal value As String)
                _Comment = value
            End Set
        End Property
        Private _Comment As String = ""

        ''' <summary>
        ''' Brackets escape the Group keyword. Member access through a row needs no brackets.
        ''' </summary>
        Public Property [Group]() As String
            Get
                Return _Group
            End Get
            Set(ByVal value As String)
                _Group = value
            End Set
        End Property
        Private _Group As String = ""

        Public Property GroupCaption() As String
            Get
                Return _GroupCaption
            End Get
            Set(ByVal value As String)
                _GroupCaption = value
            End Set
        End Property
        Private _GroupCaption As String = ""

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property
        Private _Description As String = ""

        Public Property MTExpMethod() As String
            Get
                Return _MTExpMethod
            End Get
            Set(ByVal value As String)
                ' The value is kept as text, and no list of allowed values is checked here.
                _MTExpMethod = value
            End Set
        End Property
        Private _MTExpMethod As String = ""

        ''' <summary>
        ''' Nullable, unlike Date, so a missing income date stays distinct from any real date.
        ''' Readers need to check HasValue before using Value.
        ''' </summary>
        Public Property IncomeDate() As Nullable(Of DateTime)
            Get
                Return _IncomeDate
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                ' Assigning Nothing puts the property back into the no-value state. Assigning
                ' DateTime.MinValue gives HasValue = True, unlike Date, where MinValue cannot be
                ' told apart from unset.
                _IncomeDate = value
            End Set
        End Property
        Private _IncomeDate As Nullable(Of DateTime)

        Public Property PartyPartID() As Integer
            Get
                Return _PartyPartID
            End Get
            Set(ByVal value As Integer)
                ' PartyPartID is not tied to PartyPartCode, PartyPartCaption or IncomeDate, and
                ' each of them is assigned on its own.
                _PartyPartID = value
            End Set
        End Property
        Private _PartyPartID As Integer

        Public Property PartyPartCode() As String
            Get
                Return _PartyPartCode
            End Get
            Set(ByVal value As String)
                _PartyPartCode = value
            End Set
        End Property
        Private _PartyPartCode As String = ""

        Public Property PartyPartCaption() As String
            Get
                Return _PartyPartCaption
            End Get
            Set(ByVal value As String)
                _PartyPartCaption = value
            End Set
        End Property
        Private _PartyPartCaption As String = ""
        Public Property PartyDocNum() As String
            Get
                Return _PartyDocNum
            End Get
            Set(ByVal value As String)
                _PartyDocNum = value
            End Set
        End Property
        Private _PartyDocNum As String = ""
        Public Property DocType() As String
            Get
                Return _DocType
            End Get
            Set(ByVal value As String)
                ' DocType is free text and is not checked against DocNum or PartyDocNum.
                _DocType = value
            End Set
        End Property
        Private _DocType As String = ""
        Public Property PartyCost() As Decimal
            Get
                Return _PartyCost
            End Get
            Set(ByVal value As Decimal)
                ' PartyCost and PartyCostVAT are independent of each other. Neither is computed
                ' from Cost, CostVATSumm or the VAT flag.
                _PartyCost = value
            End Set
        End Property
        Private _PartyCost As Decimal = 0
        Public Property PartyCostVAT() As Decimal
            Get
                Return _PartyCostVAT
            End Get
            Set(ByVal value As Decimal)
                _PartyCostVAT = value
            End Set
        End Property
        Private _PartyCostVAT As Decimal = 0
        Public Property CorrObjectType() As String
            Get
                Return _CorrObjectType
            End Get
            Set(ByVal value As String)
                ' CorrObjectType is not checked against PartIDCorrObject or CorrObjectCode, so a
                ' type string and an id of 0 can sit together on one row.
                _CorrObjectType = value
            End Set
        End Property
        Private _CorrObjectType As String = ""

        Public Property QuantityDb() As Decimal
            Get
                Return _QuantityDb
            End Get
            Set(ByVal value As Decimal)
                ' The Db and Cr columns are six separate Decimal fields with no cross-check. A row
                ' may hold QuantityDb = 5 and QuantityCr = 2 at once, whatever DbCr says, and a
                ' consumer wanting a net figure computes 5 - 2 = 3 itself.
                _QuantityDb = value
            End Set
        End Property
        Private _QuantityDb As Decimal = 0
        Public Property SummaDb() As Decimal
            Get
                Return _SummaDb
            End Get
            Set(ByVal value As Decimal)
                _SummaDb = value
            End Set
        End Property
        Private _SummaDb As Decimal = 0
        Public Property VATSummaDb() As Decimal
            Get
                Return _VATSummaDb
            End Get
            Set(ByVal value As Decimal)
                _VATSummaDb = value
            End Set
        End Property
        Private _VATSummaDb As Decimal = 0
        Public Property QuantityCr() As Decimal
            Get
                Return _QuantityCr
            End Get
            Set(ByVal value As Decimal)
                _QuantityCr = value
            End Set
        End Property
        Private _QuantityCr As Decimal = 0
        Public Property SummaCr() As Decimal
            Get
                Return _SummaCr
            End Get
            Set(ByVal value As Decimal)
                _SummaCr = value
            End Set
        End Property
        Private _SummaCr As Decimal = 0
        Public Property VATSummaCr() As Decimal
            Get
                Return _VATSummaCr
            End Get
            Set(ByVal value As Decimal)
                _VATSummaCr = value
            End Set
        End Property
        Private _VATSummaCr As Decimal = 0
        Public Property Body() As String
            Get
                Return _Body
            End Get
            Set(ByVal value As String)
                ' Any string is kept, Nothing included, and no size limit applies.
                _Body = value
            End Set
        End Property
        Private _Body As String = ""
        ''' <summary>
        ''' Implements IMatchedUpdateKey by comparing the key with Base only, so rows sharing a Base
        ''' all match the same key. CType throws InvalidCastException for a key that is not a Guid.
        ''' A key of Nothing converts to Guid.Empty and matches every row whose Base was never set.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            ' Guid equality is by value, so a key boxed from another variable holding the same
            ' Guid still matches. The cast runs before the comparison, so a key of the wrong type
            ' throws rather than returning False.
            Return CType(key, Guid) = Base
        End Function

        ''' <summary>
        ''' Unlike the journal fields above, this one starts as String.Empty.
        ''' </summary>
        Public Property DatabaseName() As String
            Get
                Return _DatabaseName
            End Get
            Set(ByVal value As String)
                _DatabaseName = value
            End Set
        End Property
        ''' <summary>
        ''' String.Empty and "" are the same value, so DatabaseName = "" and
        ''' String.IsNullOrEmpty(DatabaseName) are both True on a row where it was never set.
        ''' </summary>
        Private _DatabaseName As String = String.Empty

    End Class
End Namespace
