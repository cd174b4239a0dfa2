' Holds one partner-to-item mapping: a partner's own code, caption and unit for an item, the
' internal material or service it maps to, a conversion coefficient and an 8-byte row stamp.
' Matched compares a row with a PartnerMTRowKey on partner ID, partner item code and partner unit
' code, which is the same triple the provider's keyed query filters on. Clone copies every
' property into a new instance, so callers can edit the copy while the original keeps the values
' loaded from the database.
Imports QuataVik.Core


Namespace Directories

    Public Class PartnerMTRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' Key passed to Matched and to the provider's keyed query. PartItemUnitCode is compared
        ''' with the row's PartItemUnit, not with PartItemUnitID or PartItemUnitName.
        ''' </summary>
        Public Class PartnerMTRowKey
            Public Property PartID As Int32
            Public Property PartItemCode As String
            Public Property PartItemUnitCode As String
        End Class

        Private _PARTID As Int32
        Public Property PARTID() As Int32
            Get
                Return _PARTID
            End Get
            Set(ByVal value As Int32)
                _PARTID = value
            End Set
        End Property

        ''' <summary>
        ''' Every string property starts as an empty string, so a row built without a reader never
        ''' returns Nothing from these getters.
        ''' </summary>
        Private _PartCode As [String] = ""
        Public Property PartCode() As [String]
            Get
                Return _PartCode
            End Get
            Set(ByVal value As [String])
                _PartCode = Value
            End Set
        End Property

        Private _PartCaption As [String] = ""
        Public Property PartCaption() As [String]
            Get
                Return _PartCaption
            End Get
            Set(ByVal value As [String])
                _PartCaption = Value
            End Set
        End Property

        Private _PartTIN As [String] = ""
        Public Property PartTIN() As [String]
            Get
                Return _PartTIN
            End Get
            Set(ByVal value As [String])
                _PartTIN = Value
            End Set
        End Property

        Private _Type As [String] = ""
        Public Property Type() As [String]
            Get
                Return _Type
            End Get
            Set(ByVal value As [String])
                _Type = Value
            End Set
        End Property

        Private _PartItemCode As [String] = ""
        Public Property PartItemCode() As [String]
            Get
                Return _PartItemCode
            End Get
            Set(ByVal value As [String])
                _PartItemCode = Value
            End Set
        End Property

        Private _PartItemCaption As [String] = ""
        Public Property PartItemCaption() As [String]
            Get
                Return _PartItemCaption
            End Get
            Set(ByVal value As [String])
                _PartItemCaption = Value
            End Set
        End Property

        Private _PartItemUnit As [String] = ""
        Public Property PartItemUnit() As [String]
            Get
                Return _PartItemUnit
            End Get
            Set(ByVal value As [String])
                _PartItemUnit = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0 until a loaded row or a caller sets it; Delete and the Add error message
        ''' both take this numeric unit ID alongside the unit code.
        ''' </summary>
        Private _PartItemUnitID As Int16 = 0
        Public Property PartItemUnitID() As Int16
            Get
                Return _PartItemUnitID
            End Get
            Set(ByVal value As Int16)
                _PartItemUnitID = Value
            End Set
        End Property

        Private _PartItemUnitName As [String] = ""
        Public Property PartItemUnitName() As [String]
            Get
                Return _PartItemUnitName
            End Get
            Set(ByVal value As [String])
                _PartItemUnitName = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 1, so a new row that never sets it keeps the partner quantity unchanged.
        ''' </summary>
        Private _Coeff As Decimal = 1
        Public Property Coeff() As Decimal
            Get
                Return _Coeff
            End Get
            Set(ByVal value As Decimal)
                _Coeff = Value
            End Set
        End Property

        Private _ItemID As Int32
        Public Property ItemID() As Int32
            Get
                Return _ItemID
            End Get
            Set(ByVal value As Int32)
                _ItemID = value
            End Set
        End Property

        Private _ItemCode As [String] = ""
        Public Property ItemCode() As [String]
            Get
                Return _ItemCode
            End Get
            Set(ByVal value As [String])
                _ItemCode = Value
            End Set
        End Property

        Private _ItemCaption As [String] = ""
        Public Property ItemCaption() As [String]
            Get
                Return _ItemCaption
            End Get
            Set(ByVal value As [String])
                _ItemCaption = Value
            End Set
        End Property

        Private _ItemUnit As [String] = ""
        Public Property ItemUnit() As [String]
            Get
                Return _ItemUnit
            End Get
            Set(ByVal value As [String])
                _ItemUnit = Value
            End Set
        End Property

        Private _ItemUnitName As [String] = ""
        Public Property ItemUnitName() As [String]
            Get
                Return _ItemUnitName
            End Get
            Set(ByVal value As [String])
                _ItemUnitName = Value
            End Set
        End Property

        Public TS As Byte() = New Byte(8 - 1) {}

        ''' <summary>
        ''' Key is converted implicitly to PartnerMTRowKey. A key of another type throws
        ''' InvalidCastException, and Nothing fails when K.PartID is read. The VB string = operator
        ''' treats Nothing and "" as equal. For example, a key (5, "A1", "KG") matches only a row
        ''' with PARTID 5, PartItemCode "A1" and PartItemUnit "KG".
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim K As PartnerMTRowKey = Key
            Return (K.PartID = PARTID AndAlso K.PartItemCode = PartItemCode AndAlso K.PartItemUnitCode = PartItemUnit)
        End Function

        ''' <summary>
        ''' Every property is copied by value except TS. TS is an array, so the clone and the
        ''' original share the same buffer object.
        ''' </summary>
        Public Function Clone() As PartnerMTRow
            Return New PartnerMTRow With {
                .PARTID = PARTID,
                .PartCode = PartCode,
                .PartCaption = PartCaption,
                .PartTIN = PartTIN,
                .Type = Type,
                .PartItemCode = PartItemCode,
                .PartItemCaption = PartItemCaption,
                .PartItemUnit = PartItemUnit,
                .PartItemUnitID = PartItemUnitID,
                .PartItemUnitName = PartItemUnitName,
                .Coeff = Coeff,
                .ItemID = ItemID,
                .ItemCode = ItemCode,
                .ItemCaption = ItemCaption,
                .ItemUnit = ItemUnit,
                .ItemUnitName = ItemUnitName,
                .TS = TS
            }
        End Function
    End Class

End Namespace
